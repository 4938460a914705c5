/*
 * Defines the recognised connector codes as lowercase string constants and answers two questions
 * about a code: whether it has a data table of its own and whether it can be rebuilt. Both helpers
 * compare the code by exact, case-sensitive string equality against fixed sets of these constants,
 * so a caller must pass the stored lowercase value, as in "view" rather than "View".
 * NonRefreshable supplies the set that CanRebuild excludes. That set holds every code HasDataTable
 * excludes, so any code without a data table also cannot be rebuilt.
 */
using Dornetor.Json;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Dornetor.Enums
{
	
	/// <summary>
	/// A numeric suffix is part of the code, so Airtable1 and Airtable2 are distinct values, and no
	/// helper here treats them as related.
	/// </summary>
	public struct ConnectorCode
	{
		public const String Access = "access";
		public const String Aircall1 = "aircall1";
		public const String AccessCRM1 = "accesscrm1";
		public const String Alchemer1 = "alchemer1";
		public const String Airtable1 = "airtable1";
		public const String Airtable2 = "airtable2";
		public const String AmazonAurora = "amazonaurora";
		public const String AmazonDynamoDB = "amazondynamodb";
		public const String AmazonDynamoDB2 = "amazondynamodb2";
		public const String AmazonRDSMariaDB1 = "amazonrdsmariadb1";
		public const String AmazonRDSMySQL1 = "amazonrdsmysql1";
		public const String AmazonRDSOracle1 = "amazonrdsoracle1";
		public const String AmazonRDSSQLServer1 = "amazonrdssqlserver1";
		public const String AmazonRedshift = "amazonredshift";
		public const String AmazonRDSPostgreSQL1 = "amazonrdspostgresql1";
		public const String AmazonS3 = "amazons3";
		public const String ApacheHive1 = "apachehive1";
		public const String AmazonSellerCentral1 = "amazonsellercentral1";
		public const String AmazonVendorCentral1 = "amazonvendorcentral1";
		public const String AzureBlobStorage1 = "azureblobstorage1";
		public const String AzureDataLake1 = "azuredatalake1";
		public const String AzureSynapse1 = "azuresynapse1";
		public const String BambooHR1 = "bamboohr1";
		public const String Basecamp2 = "basecamp2";
		public const String Basecamp3 = "basecamp3";
		public const String Box = "box";
		public const String BingAds1 = "bingads1";
		public const String Cassandra = "cassandra";
		public const String Calendly1 = "calendly1";
		public const String ConnectionBroker = "connectionbroker";
		public const String ConfluenceCloud1 = "confluencecloud1";
		public const String ConstantContact = "constantcontact";
		public const String ConstantContact2 = "constantcontact2";
		/// <summary>
		/// Custom, Disconnected, Email, FormChangeLog and Table are not excluded by HasDataTable
		/// but are listed in NonRefreshable, so they count as having a data table yet CanRebuild
		/// returns false for them.
		/// </summary>
		public const String Custom = "custom";
		public const String DatabricksFiles1 = "databricksfiles1";
		public const String DatabricksSQL1 = "databrickssql1";
		/// <summary>
		/// Its value is "fusion", not the lowercased member name as with most constants, so refer
		/// to this member rather than building the string from the name.
		/// </summary>
		public const String DataFusion = "fusion";
		/// <summary>
		/// Value "merge" likewise differs from the member name; with DataFusion and View it is one
		/// of the three codes HasDataTable reports as having no data table.
		/// </summary>
		public const String DataMerge = "merge";
        public const String Dataverse1 = "dataverse1";
        public const String Disconnected = "disconnected";
		public const String Dropbox = "dropbox";
		public const String Email = "email";
		public const String Facebook1 = "facebook1";
		public const String Facebook2 = "facebook2";
		public const String FacebookAds = "facebookads";
		public const String FileStorage1 = "filestorage1";
		public const String FormChangeLog = "formchangelog";
		public const String FreshBooks1 = "freshbooks1";
		public const String FreshBooks2 = "freshbooks2";
		public const String FTP = "ftp";
		public const String GoogleAdManager1 = "googleadmanager1";
		public const String GoogleAds1 = "googleads1";
		public const String GoogleAdWords = "googleadwords";
		public const String GoogleAnalytics = "googleanalytics";
		public const String GoogleAnalytics2 = "googleanalytics2";
		public const String GoogleAnalyticsV41 = "googleanalyticsv41";
		public const String GoogleAnalyticsQuery = "googleanalyticsquery";
		public const String GoogleBigQuery = "googlebigquery";
		public const String GoogleBigQuery2 = "googlebigquery2";
		public const String GoogleCloudStorage1 = "googlecloudstorage1";
		public const String GoogleDrive = "googledrive";
		public const String GoogleSearchConsole1 = "googlesearchconsole1";
		public const String GoogleSheets = "googlesheets";
		public const String GraphQL1 = "graphql1";
		public const String HTTP = "http";
		public const String Hubspot = "hubspot";
		public const String HubSpot2 = "hubspot2";
		/// <summary>
		/// Holds "infusionsoft", dropping the DataService part of the member name, while
		/// InfusionsoftRest keeps its full lowercase name.
		/// </summary>
		public const String InfusionsoftDataService = "infusionsoft";
		public const String InfusionsoftRest = "infusionsoftrest";
		public const String Instagram = "instagram";
		public const String InstagramBusiness1 = "instagrambusiness1";
		public const String Jira1 = "jira1";
		public const String JiraCloudPlatform1 = "jiracloudplatform1";
		public const String JiraServiceManagementCloud1 = "jiraservicemanagementcloud1";
		public const String JiraSoftwareCloud1 = "jirasoftwarecloud1";
		public const String Klaviyo1 = "klaviyo1";
		public const String Kochava = "kochava";
		public const String LDAP = "ldap";
		public const String LocalFile = "localfile";
		public const String LinkedIn1 = "linkedin1";
		public const String Mailchimp1 = "mailchimp1";
		public const String MFiles1 = "mfiles1";
		public const String MFiles2 = "mfiles2";
		public const String Magento = "magento";
		public const String MariaDB = "mariadb";
		public const String Monday1 = "monday1";
		public const String MongoDB = "mongodb";
		public const String MongoDBShell = "mongodbshell";
		public const String MongoDBShellAtlas1 = "mongodbshellatlas1";
		public const String Mothernode = "mothernode";
		public const String Notion1 = "notion1";
		public const String MySQL = "mysql";
		public const String NetSuite = "netsuite";
		public const String NetSuite2 = "netsuite2";
		public const String OData = "odata";
		public const String OData2 = "odata2";
		public const String ODBC = "odbc";
		public const String OneDrive = "onedrive";
		public const String OneDriveBusiness = "onedrivebusiness";
		public const String Oracle = "oracle";
		public const String Pennylane1 = "pennylane1";
		public const String Percona = "percona";
		public const String Pinterest1 = "pinterest1";
		public const String PipeDrive = "pipedrive";
		public const String Podio1 = "podio1";
		public const String PostgreSQL = "postgresql";
		public const String PrestaShop1 = "prestashop1";
		public const String QuickBooksOnline = "quickbooksonline";
		public const String QuickBooksOnline2 = "quickbooksonline2";
		public const String RingCentral1 = "ringcentral1";
		public const String RSS = "rss";
		public const String Salesforce = "salesforce";
		public const String Salesforce2 = "salesforce2";
		public const String Sellsy1 = "sellsy1";
		public const String SharePoint1 = "sharepoint1";
		public const String Shopify1 = "shopify1";
		public const String Smartsheet = "smartsheet";
		public const String Snowflake1 = "snowflake1";
		public const String SqlServer = "sqlserver";
		public const String SugarCRM = "sugarcrm";
		public const String SugarCRM2 = "sugarcrm2";
		public const String Supermetrics = "supermetrics";
		public const String SurveyMonkey = "surveymonkey";
		public const String SurveyMonkey2 = "surveymonkey2";
		public const String Table = "table";
		public const String TikTok1 = "tiktok1";
			  public const String TikTokAds1 = "tiktokads1";
		  public const String TikTokShop1 = "tiktokshop1";
		public const String Trello1 = "trello1";
		public const String TSheets = "tsheets";
		public const String Twitter1 = "twitter1";
        public const String Template = "template";
		public const String Twitter2 = "twitter2";
		public const String VeevaCRM1 = "veevacrm1";
		public const String View = "view";
		public const String WebService = "webservice";
		public const String WooCommerce = "woocommerce";
		public const String Xero = "xero";
		public const String Xero2 = "xero2";
		public const String YouTubeAnalytics1 = "youtubeanalytics1";
		public const String YouTubeAnalytics2 = "youtubeanalytics2";
		public const String Zendesk = "zendesk";
		public const String ZohoCRM1 = "zohocrm1";
		


		#region HasDataTable

		/// <summary>
		/// Returns false only when code is exactly "fusion", "merge" or "view"; any other string,
		/// including null, an empty string or a value outside this struct, yields true. Example:
		/// HasDataTable("mysql") is true and HasDataTable("view") is false.
		/// </summary>
		public static Boolean HasDataTable(String code)
		{
			// The array is rebuilt on each call, and Array.Exists stops at the first element equal
			// to code.
			String[] arr = {
									DataFusion,
									DataMerge,
									View
							};

			return !Array.Exists(arr, x => x == code);
		}

		#endregion


		#region CanRebuild

		/// <summary>
		/// Rebuildable means absent from NonRefreshable: CanRebuild("table") finds "table" in the
		/// list and returns false, while CanRebuild("sqlserver") returns true; null is never in the
		/// list, so it also gives true.
		/// </summary>
		public static Boolean CanRebuild(String pCode)
		{
			return !NonRefreshable().Contains(pCode);
		}

		#endregion
		
		#region NonRefreshable

		/// <summary>
		/// Returns a new list of eight codes on every call, so a caller may add to or remove from
		/// it without changing what later calls or CanRebuild see.
		/// </summary>
		public static List<String> NonRefreshable()
		{
			return (new[] {
									Custom,
									DataFusion,
									DataMerge,
									Disconnected,
									Email,
									FormChangeLog,
									Table,
									View
							}).ToList();
		}

		#endregion
	}
}
