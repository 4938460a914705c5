/*
 * Lowercase names of SignalR hubs, one string constant per hub, so every caller uses the same
 * spelling.
 */
namespace Dornetor.Enums
{
/// <summary>
/// Const values are compiled into each calling assembly, so changing one needs its callers rebuilt.
/// </summary>
public struct SignalRHubs
{
    public const string AdminHub = "adminhub";
    public const string ContainerHub = "containerhub";
    public const string DashboardHub = "dashboardhub";
    public const string DataLoaderHub = "dataloaderhub";
    public const string EditorHub = "editorhub";
    public const string LoginHub = "loginhub";
    public const string ServerAppHub = "serverapphub";
    public const string SupportChatHub = "supportchathub";
    public const string UserHub = "userhub";
    public const string ReportHub = "reporthub";
}
}
