// Stand-in for Devart dotConnect for Oracle's OracleDataReader (not the vendor's code), written from
// OracleHelper and DataLoadHelper: reads a PostgreSQL result through Npgsql and names its column
// types as Oracle would (NUMBER with precision and scale, VARCHAR2, CHAR, DATE, TIMESTAMP, RAW...),
// derived from the PostgreSQL types; with TrimFixedChar, CHAR values lose their trailing blanks.
using System;
using System.Data;
using Devart.Common;
using Npgsql;

namespace Devart.Data.Oracle
{
    public class OracleDataReader : ForwardingDataReader<NpgsqlDataReader>
    {
        private readonly bool _trimFixedChar;

        internal OracleDataReader(NpgsqlDataReader inner, bool trimFixedChar) : base(inner)
        {
            _trimFixedChar = trimFixedChar;
        }

        /// <summary>
        /// The Oracle type of a column from its PostgreSQL type and facets: name, size, precision and
        /// scale (0 when it has none).
        /// </summary>
        private (string Name, int Size, int Precision, int Scale) OracleType(int ordinal, int size, int precision, int scale)
        {
            var type = Inner.GetPostgresType(ordinal);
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

        private bool IsFixedChar(int ordinal) => _trimFixedChar && Inner.GetPostgresType(ordinal).InternalName == "bpchar";

        public override DataTable GetSchemaTable()
        {
            var schema = Inner.GetSchemaTable();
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
            var value = Inner.GetValue(ordinal);
            return value is string text && IsFixedChar(ordinal) ? text.TrimEnd(' ') : value;
        }

        public override string GetString(int ordinal) => IsFixedChar(ordinal) ? Inner.GetString(ordinal).TrimEnd(' ') : Inner.GetString(ordinal);
    }
}
