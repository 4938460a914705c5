// Stand-in for Cassandra.Data of the DataStax C# driver for Cassandra (not the vendor's code):
// CqlConnection, CqlCommand and their reader, as CassandraHelper and DataLoadHelper call them.
// They hand on to Npgsql (see Cluster.cs for the backing database). The reader gives PostgreSQL's
// schema table and values, except that date and time columns are typed and read as LocalDate and
// LocalTime. Members the callers never use throw NotSupportedException.
using System;
using System.Collections;
using System.Data;
using System.Data.Common;
using Npgsql;

namespace Cassandra.Data
{
    public class CqlConnection : DbConnection
    {
        internal NpgsqlConnection Inner;

        public CqlConnection(string connectionString) { ConnectionString = connectionString; }

        public override string ConnectionString { get; set; }
        public override void Open() => Inner = Backend.Open(ConnectionString);
        public override void Close() => Inner?.Close();
        public override ConnectionState State => Inner?.State ?? ConnectionState.Closed;
        protected override void Dispose(bool disposing) { if (disposing) Inner?.Dispose(); base.Dispose(disposing); }

        public override string Database => throw new NotSupportedException();
        public override string DataSource => throw new NotSupportedException();
        public override string ServerVersion => throw new NotSupportedException();
        public override void ChangeDatabase(string databaseName) => throw new NotSupportedException();
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) => throw new NotSupportedException();
        /// <summary>
        /// In this stub, CreateCommand throws NotSupportedException. The real driver's connection
        /// returns a new CqlCommand bound to it, so code that needs a command here must build a
        /// CqlCommand itself and set its Connection.
        /// </summary>
        protected override DbCommand CreateDbCommand() => throw new NotSupportedException();
    }

    public class CqlCommand : DbCommand
    {
        private NpgsqlCommand _inner;

        public override string CommandText { get; set; }
        public override int CommandTimeout { get; set; }
        protected override DbConnection DbConnection { get; set; }

        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            _inner = new NpgsqlCommand(CommandText, ((CqlConnection)DbConnection).Inner) { CommandTimeout = CommandTimeout };
            return new CqlReader(_inner.ExecuteReader(behavior));
        }

        public override void Cancel() => _inner?.Cancel();
        protected override void Dispose(bool disposing) { if (disposing) _inner?.Dispose(); base.Dispose(disposing); }

        public override CommandType CommandType { get => CommandType.Text; set => throw new NotSupportedException(); }
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        protected override DbParameterCollection DbParameterCollection => throw new NotSupportedException();
        protected override DbTransaction DbTransaction { get => null; set => throw new NotSupportedException(); }
        protected override DbParameter CreateDbParameter() => throw new NotSupportedException();
        /// <summary>
        /// ExecuteNonQuery and ExecuteScalar throw in this stub, while the real CqlCommand runs the
        /// statement. Here only ExecuteReader reaches the database.
        /// </summary>
        public override int ExecuteNonQuery() => throw new NotSupportedException();
        public override object ExecuteScalar() => throw new NotSupportedException();
        public override void Prepare() => throw new NotSupportedException();
    }

    internal class CqlReader : DbDataReader
    {
        private readonly NpgsqlDataReader _inner;

        internal CqlReader(NpgsqlDataReader inner) { _inner = inner; }

        public override Type GetFieldType(int ordinal) => _inner.GetDataTypeName(ordinal) switch
        {
            "date" => typeof(LocalDate),
            "time without time zone" => typeof(LocalTime),
            _ => _inner.GetFieldType(ordinal)
        };

        public override object GetValue(int ordinal)
        {
            if (_inner.IsDBNull(ordinal)) return DBNull.Value;
            var type = GetFieldType(ordinal);
            if (type == typeof(LocalDate)) return new LocalDate(_inner.GetDateTime(ordinal));
            if (type == typeof(LocalTime)) return new LocalTime(_inner.GetTimeSpan(ordinal));
            return _inner.GetValue(ordinal);
        }

        public override int GetValues(object[] values)
        {
            var count = Math.Min(values.Length, FieldCount);
            for (var i = 0; i < count; i++) values[i] = GetValue(i);
            return count;
        }

        public override object this[int ordinal] => GetValue(ordinal);
        public override object this[string name] => GetValue(GetOrdinal(name));
        public override DataTable GetSchemaTable() => _inner.GetSchemaTable();
        public override int FieldCount => _inner.FieldCount;
        public override bool Read() => _inner.Read();
        public override bool IsDBNull(int ordinal) => _inner.IsDBNull(ordinal);
        public override string GetName(int ordinal) => _inner.GetName(ordinal);
        public override int GetOrdinal(string name) => _inner.GetOrdinal(name);
        public override string GetDataTypeName(int ordinal) => _inner.GetDataTypeName(ordinal);
        public override bool NextResult() => _inner.NextResult();
        public override bool HasRows => _inner.HasRows;
        public override bool IsClosed => _inner.IsClosed;
        public override int RecordsAffected => _inner.RecordsAffected;
        public override int Depth => _inner.Depth;
        public override IEnumerator GetEnumerator() => new DbEnumerator(this);
        protected override void Dispose(bool disposing) { if (disposing) _inner.Dispose(); base.Dispose(disposing); }

        public override bool GetBoolean(int ordinal) => _inner.GetBoolean(ordinal);
        public override byte GetByte(int ordinal) => _inner.GetByte(ordinal);
        public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length) => _inner.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length);
        public override char GetChar(int ordinal) => _inner.GetChar(ordinal);
        public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length) => _inner.GetChars(ordinal, dataOffset, buffer, bufferOffset, length);
        public override DateTime GetDateTime(int ordinal) => _inner.GetDateTime(ordinal);
        public override decimal GetDecimal(int ordinal) => _inner.GetDecimal(ordinal);
        public override double GetDouble(int ordinal) => _inner.GetDouble(ordinal);
        public override float GetFloat(int ordinal) => _inner.GetFloat(ordinal);
        public override Guid GetGuid(int ordinal) => _inner.GetGuid(ordinal);
        public override short GetInt16(int ordinal) => _inner.GetInt16(ordinal);
        public override int GetInt32(int ordinal) => _inner.GetInt32(ordinal);
        public override long GetInt64(int ordinal) => _inner.GetInt64(ordinal);
        public override string GetString(int ordinal) => _inner.GetString(ordinal);
    }
}
