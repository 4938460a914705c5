// Stand-in for Devart dotConnect for MySQL (not the vendor's code): the connection-string builder
// with the members that DataLoadInfo and MySqlHelper set.
using Devart.Common;

namespace Devart.Data.MySql
{
    public class MySqlConnectionStringBuilder : ConnectionStringBuilderBase
    {
        public MySqlConnectionStringBuilder() { }

        public MySqlConnectionStringBuilder(string connectionString) { ConnectionString = connectionString; }

        public string Host { get => GetString("Host"); set => this["Host"] = value; }
        public int Port { get => GetInt("Port"); set => this["Port"] = value; }
        public string UserId { get => GetString("User Id"); set => this["User Id"] = value; }
        public string Password { get => GetString("Password"); set => this["Password"] = value; }
        public int KeepAlive { get => GetInt("Keep Alive"); set => this["Keep Alive"] = value; }
        public string Database { get => GetString("Database"); set => this["Database"] = value; }
    }
}
