// Stand-in for Devart dotConnect for Oracle (not the vendor's code): the connection-string builder
// with the members that DataLoadInfo sets.
using System;
using Devart.Common;

namespace Devart.Data.Oracle
{
    public enum OracleConnectMode
    {
        Default,
        SysDba,
        SysOper
    }

    public class OracleConnectionStringBuilder : ConnectionStringBuilderBase
    {
        public OracleConnectionStringBuilder() { }

        public OracleConnectionStringBuilder(string connectionString) { ConnectionString = connectionString; }

        public string Server { get => GetString("Server"); set => this["Server"] = value; }
        public int Port { get => GetInt("Port"); set => this["Port"] = value; }
        public string UserId { get => GetString("User Id"); set => this["User Id"] = value; }
        public string Password { get => GetString("Password"); set => this["Password"] = value; }
        public int ConnectionTimeout { get => GetInt("Connection Timeout"); set => this["Connection Timeout"] = value; }
        public bool Direct { get => GetBool("Direct"); set => this["Direct"] = value; }
        public bool Pooling { get => GetBool("Pooling"); set => this["Pooling"] = value; }
        public string ServiceName { get => GetString("Service Name"); set => this["Service Name"] = value; }
        public string Sid { get => GetString("Sid"); set => this["Sid"] = value; }

        public OracleConnectMode ConnectMode
        {
            get => TryGetValue("Connect Mode", out var value) ? Enum.Parse<OracleConnectMode>(Convert.ToString(value), true) : OracleConnectMode.Default;
            set => this["Connect Mode"] = value.ToString();
        }
    }
}
