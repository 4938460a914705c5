// Stand-in for the DataStax C# driver for Cassandra (not the vendor's code): Cluster, its builder,
// its Metadata and the driver's exceptions, as CassandraHelper calls them. There is no Cassandra
// server here: the cluster is the PostgreSQL database dornetor_test (Backend.Database; the one
// that scripts/services.sh creates), reached through Npgsql at the contact point, port and login
// of the connection string. Keyspaces are that database's schemas, tables their tables, and a
// query runs with the default keyspace as its search path. A refused login is an
// AuthenticationException, a missing privilege (SQLSTATE 42501) an UnauthorizedException, any
// other failure to connect a DriverException.
using System;
using System.Collections.Generic;
using Npgsql;

namespace Cassandra
{
    public class DriverException : Exception
    {
        public DriverException(string message, Exception innerException) : base(message, innerException) { }
    }

    public class AuthenticationException : DriverException
    {
        public AuthenticationException(string message, Exception innerException) : base(message, innerException) { }
    }

    public class UnauthorizedException : DriverException
    {
        public UnauthorizedException(string message, Exception innerException) : base(message, innerException) { }
    }

    public class Builder
    {
        private string _connectionString;

        public Builder WithConnectionString(string connectionString) { _connectionString = connectionString; return this; }

        public Cluster Build() => new Cluster(_connectionString);
    }

    public sealed class Cluster : IDisposable
    {
        private readonly string _connectionString;
        private NpgsqlConnection _connection;

        internal Cluster(string connectionString) { _connectionString = connectionString; Metadata = new Metadata(this); }

        public static Builder Builder() => new Builder();

        public Metadata Metadata { get; }

        // The connection is opened on the first catalogue read and closed when the Cluster is disposed.
        internal List<string> ReadNames(string sql, string keyspace = null)
        {
            _connection ??= Backend.Open(_connectionString);
            using var command = new NpgsqlCommand(sql, _connection);
            if (keyspace != null) command.Parameters.AddWithValue("keyspace", keyspace);
            using var reader = command.ExecuteReader();
            var names = new List<string>();
            while (reader.Read()) names.Add(reader.GetString(0));
            return names;
        }

        public void Dispose() => _connection?.Dispose();
    }

    public class Metadata
    {
        private readonly Cluster _cluster;

        internal Metadata(Cluster cluster) { _cluster = cluster; }

        public ICollection<string> GetKeyspaces() =>
            _cluster.ReadNames("SELECT schema_name FROM information_schema.schemata ORDER BY 1");

        public ICollection<string> GetTables(string keyspace) =>
            _cluster.ReadNames("SELECT table_name FROM information_schema.tables WHERE table_schema = @keyspace AND table_type = 'BASE TABLE' ORDER BY 1", keyspace);
    }

    internal static class Backend
    {
        public const string Database = "dornetor_test";

        // Opens an Npgsql connection from a Cassandra connection string.
        public static NpgsqlConnection Open(string cassandraConnectionString)
        {
            var cassandra = new CassandraConnectionStringBuilder(cassandraConnectionString);
            var connection = new NpgsqlConnection(new NpgsqlConnectionStringBuilder
            {
                Host = string.Join(",", cassandra.ContactPoints),
                Port = cassandra.Port,
                Username = cassandra.Username,
                Password = cassandra.Password,
                Database = Database,
                SearchPath = cassandra.DefaultKeyspace
            }.ConnectionString);
            try
            {
                connection.Open();
                return connection;
            }
            catch (PostgresException ex) when (ex.SqlState == PostgresErrorCodes.InvalidPassword || ex.SqlState == PostgresErrorCodes.InvalidAuthorizationSpecification)
            {
                connection.Dispose();
                throw new AuthenticationException(ex.MessageText, ex);
            }
            catch (PostgresException ex) when (ex.SqlState == PostgresErrorCodes.InsufficientPrivilege)
            {
                connection.Dispose();
                throw new UnauthorizedException(ex.MessageText, ex);
            }
            catch (NpgsqlException ex)
            {
                connection.Dispose();
                throw new DriverException(ex.Message, ex);
            }
        }
    }
}
