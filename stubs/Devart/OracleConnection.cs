// Stand-in for Devart dotConnect for Oracle's OracleConnection (not the vendor's code), written from
// OracleHelper: no Oracle server can be had, so the connection hands on to Npgsql against PostgreSQL.
// The service name or SID names the database; with neither (listing services) the server's default
// database "postgres" is reached. Direct, ConnectMode and the licence key are carried, not acted on.
using System;
using System.Data;
using System.Data.Common;
using Npgsql;

namespace Devart.Data.Oracle
{
    public class OracleConnection : DbConnection
    {
        private string _connectionString;

        internal NpgsqlConnection Inner { get; private set; }

        public OracleConnection(string connectionString) { ConnectionString = connectionString; }

        /// <summary>Carried only: PostgreSQL always talks UTF-8 to the client.</summary>
        public bool Unicode { get; set; }

        /// <summary>When set, the readers cut the trailing blanks of CHAR values.</summary>
        public bool TrimFixedChar { get; set; }

        public override string ConnectionString
        {
            get => _connectionString;
            set
            {
                var oracle = new OracleConnectionStringBuilder(value);
                var pg = new NpgsqlConnectionStringBuilder
                {
                    Host = oracle.Server,
                    Username = oracle.UserId,
                    Password = oracle.Password,
                    Database = oracle.ServiceName ?? oracle.Sid ?? "postgres",
                    Timeout = oracle.ConnectionTimeout,
                    Pooling = oracle.Pooling,
                    SslMode = SslMode.Disable
                };
                if (oracle.Port > 0) pg.Port = oracle.Port;
                Inner?.Dispose();
                Inner = new NpgsqlConnection(pg.ConnectionString);
                _connectionString = value;
            }
        }

        public override string Database => Inner.Database;
        public override string DataSource => Inner.DataSource;
        public override string ServerVersion => Inner.ServerVersion;
        public override ConnectionState State => Inner.State;

        public override void Open() => Inner.Open();
        public override void Close() => Inner.Close();
        public override void ChangeDatabase(string databaseName) => Inner.ChangeDatabase(databaseName);
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) => Inner.BeginTransaction(isolationLevel);
        protected override DbCommand CreateDbCommand() => new OracleCommand(null, this);

        protected override void Dispose(bool disposing)
        {
            if (disposing) Inner.Dispose();
            base.Dispose(disposing);
        }
    }
}
