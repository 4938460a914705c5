// Stand-in for Devart dotConnect for MySQL (not the vendor's code): the command that MySqlHelper
// and DataLoadHelper run, handing on to a MySqlConnector command on the connection's inner one.
// A command whose connection is lost while it runs asks the connection whether to run it again.
// CommandTimeout bounds the synchronous calls; ExecuteReaderAsync runs without it, as its caller
// (MySqlHelper.ExecuteReaderWithTimeout) puts its own wall-clock limit around it.
using System;
using System.Data;
using System.Data.Common;
using System.Threading;
using System.Threading.Tasks;
using Connector = MySqlConnector;

namespace Devart.Data.MySql
{
    public class MySqlCommand : DbCommand
    {
        private MySqlConnection _connection;
        private Connector.MySqlCommand _running;

        public MySqlCommand(string commandText, MySqlConnection connection)
        {
            CommandText = commandText;
            _connection = connection;
        }

        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; } = 30;
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        protected override DbConnection DbConnection { get => _connection; set => _connection = (MySqlConnection)value; }
        protected override DbParameterCollection DbParameterCollection { get; } = new Connector.MySqlCommand().Parameters;
        protected override DbTransaction DbTransaction { get; set; }

        /// <summary>
        /// Runs a SELECT for one page only: from row startRecord, at most maxRecords rows, by a LIMIT
        /// clause after the statement. A statement that does not take that clause (not a single
        /// SELECT, or one with its own LIMIT) is answered with an InvalidOperationException.
        /// </summary>
        public DbDataReader ExecutePageReader(CommandBehavior behavior, int startRecord, int maxRecords)
        {
            var text = CommandText.Trim().TrimEnd(';').TrimEnd();
            if (!text.StartsWith("SELECT", StringComparison.OrdinalIgnoreCase))
                throw new InvalidOperationException("Paging execute allowed only for select statements.");
            return Run(command =>
            {
                command.CommandText = text + "\nLIMIT @dornetor_page_start, @dornetor_page_size";
                command.Parameters.AddWithValue("@dornetor_page_start", startRecord);
                command.Parameters.AddWithValue("@dornetor_page_size", maxRecords);
                try
                {
                    return new MySqlDataReader(command.ExecuteReader(behavior));
                }
                catch (Connector.MySqlException ex) when (ex.ErrorCode == Connector.MySqlErrorCode.ParseError)
                {
                    throw new InvalidOperationException("Paging execute allowed only for select statements.", ex);
                }
            });
        }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) => Run(command => new MySqlDataReader(command.ExecuteReader(behavior)));

        protected override async Task<DbDataReader> ExecuteDbDataReaderAsync(CommandBehavior behavior, CancellationToken cancellationToken)
        {
            for (var attempt = 1; ; attempt++)
            {
                try
                {
                    var command = NewCommand();
                    command.CommandTimeout = 0;
                    return new MySqlDataReader(await command.ExecuteReaderAsync(behavior, cancellationToken));
                }
                catch (Connector.MySqlException) when (_connection.RetryAfterLoss(attempt))
                {
                }
            }
        }

        public override int ExecuteNonQuery() => Run(command => command.ExecuteNonQuery());

        public override object ExecuteScalar() => Run(command => command.ExecuteScalar());

        private T Run<T>(Func<Connector.MySqlCommand, T> execute)
        {
            for (var attempt = 1; ; attempt++)
            {
                try
                {
                    return execute(NewCommand());
                }
                catch (Connector.MySqlException) when (_connection.RetryAfterLoss(attempt))
                {
                }
            }
        }

        private Connector.MySqlCommand NewCommand()
        {
            _running = new Connector.MySqlCommand(CommandText, _connection.Inner) { CommandTimeout = CommandTimeout, CommandType = CommandType };
            foreach (Connector.MySqlParameter parameter in DbParameterCollection) _running.Parameters.Add(parameter.Clone());
            return _running;
        }

        public override void Cancel() => _running?.Cancel();

        public override void Prepare() { }

        protected override DbParameter CreateDbParameter() => new Connector.MySqlParameter();
    }
}
