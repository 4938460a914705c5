// Stand-in for the DataStax C# driver for Cassandra (not the vendor's code): the connection-string
// builder with the members that DataLoadInfo and CassandraHelper set.
using System;
using System.Data.Common;

namespace Cassandra
{
    /// <summary>
    /// Keeps the contact points (joined with commas), the port, the login and the default keyspace
    /// as connection-string keys; a key that is absent reads as an empty array, 0 or null.
    /// </summary>
    public class CassandraConnectionStringBuilder : DbConnectionStringBuilder
    {
        public CassandraConnectionStringBuilder() { }

        public CassandraConnectionStringBuilder(string connectionString) { ConnectionString = connectionString; }

        public string[] ContactPoints
        {
            get => TryGetValue("Contact Points", out var value) ? Convert.ToString(value).Split(',') : new string[0];
            set => this["Contact Points"] = string.Join(",", value);
        }

        public int Port { get => TryGetValue("Port", out var value) ? Convert.ToInt32(value) : 0; set => this["Port"] = value; }
        public string Username { get => Get("Username"); set => this["Username"] = value; }
        public string Password { get => Get("Password"); set => this["Password"] = value; }
        public string DefaultKeyspace { get => Get("Default Keyspace"); set => this["Default Keyspace"] = value; }

        private string Get(string key) => TryGetValue(key, out var value) ? Convert.ToString(value) : null;
    }
}
