// Stand-in for Devart dotConnect for Oracle's OracleDataReader (not the vendor's code), written from
// OracleHelper and DataLoadHelper: reads a PostgreSQL result through Npgsql and names its column
// types as Oracle would (NUMBER with precision and scale, VARCHAR2, CHAR, DATE, TIMESTAMP, RAW...),
// derived from the PostgreSQL types; with TrimFixedChar, CHAR values lose their trailing blanks.
using System;
using System.Collections;
using System.Data;
using System.Data.Common;
using Npgsql;

namespace Devart.Data.Oracle
{
    public class OracleDataReader : DbDataReader
    {
        private readonly NpgsqlDataReader _inner;
        private readonly bool _trimFixedChar;

        internal OracleDataReader(NpgsqlDataReader inner, bool trimFixedChar)
        {
            _inner = inner;
            _trimFixedChar = trimFixedChar;
        }

        /// <summary>
        /// The Oracle type of a column from its PostgreSQL type and facets: name, size, precision and
        /// scale (0 when it has none).
        /// </summary>
        private (string Name, int Size, int Precision, int Scale) OracleType(int ordinal, int size, int precision, int scale)
        {
            var type = _inner.GetPostgresType(ordinal);
            switch (type.InternalName)
            {
                case "int2": return ("NUMBER", 0, 5, 0);
                case "int4": return ("NUMBER", 0, 10, 0);
                case "int8": return ("NUMBER", 0, 19, 0);
                case "numeric": return ("NUMBER", 0, precision, scale);
                case "float4":
                case "float8": return ("FLOAT", 0, 0, 0);
                case "varchar": return ("VARCHAR2", size, 0, 0);
                case "bpchar": return ("CHAR", size, 0, 0);
                case "text": return ("CLOB", 0, 0, 0);
                case "date": return ("DATE", 0, 0, 0);
                case "timestamp": return ("TIMESTAMP", 0, 0, 6);
                case "timestamptz": return ("TIMESTAMP WITH TIME ZONE", 0, 0, 6);
                case "bytea": return ("RAW", size, 0, 0);
                default: return (type.Name.ToUpperInvariant(), size, 0, 0);
            }
        }

        private bool IsFixedChar(int ordinal) => _trimFixedChar && _inner.GetPostgresType(ordinal).InternalName == "bpchar";

        public override DataTable GetSchemaTable()
        {
            var schema = _inner.GetSchemaTable();
            if (schema == null) return null;
            static int Facet(DataRow row, string name) => row[name] is int value && value > 0 ? value : 0;
            foreach (DataColumn column in schema.Columns) column.ReadOnly = false;
            foreach (DataRow row in schema.Rows)
            {
                var type = OracleType((int)row["ColumnOrdinal"], Facet(row, "ColumnSize"), Facet(row, "NumericPrecision"), Facet(row, "NumericScale"));
                row["DataTypeName"] = type.Name;
                row["ColumnSize"] = type.Size == 0 ? DBNull.Value : type.Size;
                row["NumericPrecision"] = type.Precision == 0 ? DBNull.Value : type.Precision;
                row["NumericScale"] = type.Precision == 0 && type.Scale == 0 ? DBNull.Value : type.Scale;
            }
            return schema;
        }

        public override string GetDataTypeName(int ordinal) => OracleType(ordinal, 0, 0, 0).Name;

        public override object GetValue(int ordinal)
        {
            var value = _inner.GetValue(ordinal);
            return value is string text && IsFixedChar(ordinal) ? text.TrimEnd(' ') : value;
        }

        public override int GetValues(object[] values)
        {
            int count = Math.Min(values.Length, FieldCount);
            for (int i = 0; i < count; i++) values[i] = GetValue(i);
            return count;
        }

        public override string GetString(int ordinal) => IsFixedChar(ordinal) ? _inner.GetString(ordinal).TrimEnd(' ') : _inner.GetString(ordinal);
        public override object this[int ordinal] => GetValue(ordinal);
        public override object this[string name] => GetValue(GetOrdinal(name));

        public override int FieldCount => _inner.FieldCount;
        public override int Depth => _inner.Depth;
        public override bool HasRows => _inner.HasRows;
        public override bool IsClosed => _inner.IsClosed;
        public override int RecordsAffected => _inner.RecordsAffected;
        public override bool Read() => _inner.Read();
        public override bool NextResult() => _inner.NextResult();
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
        public override Type GetFieldType(int ordinal) => _inner.GetFieldType(ordinal);
        public override string GetName(int ordinal) => _inner.GetName(ordinal);
        public override int GetOrdinal(string name) => _inner.GetOrdinal(name);
        public override bool IsDBNull(int ordinal) => _inner.IsDBNull(ordinal);
        public override IEnumerator GetEnumerator() => new DbEnumerator(this);
        public override void Close() => _inner.Close();

        protected override void Dispose(bool disposing)
        {
            if (disposing) _inner.Dispose();
            base.Dispose(disposing);
        }
    }
}
