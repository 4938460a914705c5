// Stand-in for Devart dotConnect for MySQL (not the vendor's code): the connection with the members
// that MySqlHelper sets, handing on to a MySqlConnector connection opened from the same settings.
// Pooling is off: each Open is a session of its own, so a query a caller leaves running (after its
// wall-clock timeout) ends with its connection instead of holding a pooled one.
using System;
using System.Data;
using System.Data.Common;
using Devart.Common;
using Connector = MySqlConnector;

namespace Devart.Data.MySql
{
    public enum MySqlProtocol { Tcp, Ssl }

    /// <summary>SSL settings; CACert, Cert and Key are paths of PEM files, read when the connection opens.</summary>
    public class SslOptions
    {
        public string CipherList { get; set; }
        public string CACert { get; set; }
        public string Cert { get; set; }
        public string Key { get; set; }
        public string TlsProtocol { get; set; }
    }

    public enum SshAuthenticationType { Password, PublicKey, KeyboardInteractive }

    public class MySqlConnection : DbConnection
    {
        private string _connectionString;

        public MySqlConnection(string connectionString) { _connectionString = connectionString; }

        internal Connector.MySqlConnection Inner { get; private set; }

        public override string ConnectionString { get => _connectionString; set => _connectionString = value; }
        public new int ConnectionTimeout { get; set; } = 15;
        public string Charset { get; set; }
        public bool Compress { get; set; }

        /// <summary>Lets a command whose connection is lost raise ConnectionLost and, if asked, run again.</summary>
        public bool LocalFailover { get; set; }

        public MySqlProtocol Protocol { get; set; }
        public SslOptions SslOptions { get; set; }

        public event EventHandler<ConnectionLostEventArgs> ConnectionLost;

        public override string Database => Inner?.Database ?? new MySqlConnectionStringBuilder(_connectionString).Database;
        public override string DataSource => new MySqlConnectionStringBuilder(_connectionString).Host;
        public override string ServerVersion => Inner?.ServerVersion;
        public override ConnectionState State => Inner?.State ?? ConnectionState.Closed;

        public override void Open()
        {
            var given = new MySqlConnectionStringBuilder(_connectionString);
            var builder = new Connector.MySqlConnectionStringBuilder
            {
                Server = given.Host,
                Port = (uint)(given.Port == 0 ? 3306 : given.Port),
                UserID = given.UserId,
                Password = given.Password,
                Keepalive = (uint)given.KeepAlive,
                Database = given.Database ?? "",
                ConnectionTimeout = (uint)ConnectionTimeout,
                UseCompression = Compress,
                Pooling = false,
                SslMode = Connector.MySqlSslMode.None
            };
            if (!string.IsNullOrEmpty(Charset)) builder.CharacterSet = Charset;
            if (Protocol == MySqlProtocol.Ssl)
            {
                var ssl = SslOptions ?? new SslOptions();
                builder.SslMode = ssl.CACert == null ? Connector.MySqlSslMode.Required : Connector.MySqlSslMode.VerifyCA;
                builder.SslCa = ssl.CACert ?? "";
                builder.SslCert = ssl.Cert ?? "";
                builder.SslKey = ssl.Key ?? "";
                if (!string.IsNullOrEmpty(ssl.TlsProtocol)) builder.TlsVersion = ssl.TlsProtocol;
                if (!string.IsNullOrEmpty(ssl.CipherList)) builder.TlsCipherSuites = ssl.CipherList;
            }
            Inner?.Dispose();
            Inner = new Connector.MySqlConnection(builder.ConnectionString);
            Inner.Open();
        }

        /// <summary>
        /// Called by a command that failed: when the connection is no longer open and LocalFailover
        /// is on, raises ConnectionLost and, if the handler asks to retry, opens the connection again.
        /// </summary>
        internal bool RetryAfterLoss(int attemptNumber)
        {
            if (!LocalFailover || Inner == null || Inner.State == ConnectionState.Open) return false;
            var args = new ConnectionLostEventArgs(ConnectionLostCause.RuntimeError, ConnectionLostContext.Execute, attemptNumber);
            ConnectionLost?.Invoke(this, args);
            if (args.RetryMode != RetryMode.RetryAll) return false;
            Open();
            return true;
        }

        public override void Close() => Inner?.Close();

        public override void ChangeDatabase(string databaseName) => Inner.ChangeDatabase(databaseName);

        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) => Inner.BeginTransaction(isolationLevel);

        protected override DbCommand CreateDbCommand() => new MySqlCommand(null, this);

        protected override void Dispose(bool disposing)
        {
            if (disposing) Inner?.Dispose();
            base.Dispose(disposing);
        }
    }
}
