// Stand-in for Devart dotConnect for MySQL's data reader (not the vendor's code): reads a
// MySqlConnector result and hands every member on, except that unsigned integer and BIT columns
// take the .NET types dotConnect documents for them, in the field type, the values and the schema
// table's DataType: SMALLINT and MEDIUMINT UNSIGNED Int32, INT UNSIGNED and BIT Int64, BIGINT
// UNSIGNED Decimal.
using System;
using System.Data;
using System.Globalization;
using Devart.Common;
using Connector = MySqlConnector;

namespace Devart.Data.MySql
{
    public class MySqlDataReader : ForwardingDataReader<Connector.MySqlDataReader>
    {
        private Type[] _types;

        internal MySqlDataReader(Connector.MySqlDataReader inner) : base(inner) { }

        /// <summary>The dotConnect type of a column whose MySqlConnector type differs, else null.</summary>
        private Type DevartType(int ordinal)
        {
            if (_types == null)
            {
                var columns = Inner.GetColumnSchema();
                _types = new Type[columns.Count];
                for (int i = 0; i < columns.Count; i++)
                {
                    _types[i] = ((Connector.MySqlDbColumn)columns[i]).ProviderType switch
                    {
                        Connector.MySqlDbType.UInt16 or Connector.MySqlDbType.UInt24 => typeof(int),
                        Connector.MySqlDbType.UInt32 or Connector.MySqlDbType.Bit => typeof(long),
                        Connector.MySqlDbType.UInt64 => typeof(decimal),
                        _ => null
                    };
                }
            }
            return _types[ordinal];
        }

        public override Type GetFieldType(int ordinal) => DevartType(ordinal) ?? Inner.GetFieldType(ordinal);

        public override object GetValue(int ordinal)
        {
            var value = Inner.GetValue(ordinal);
            var type = DevartType(ordinal);
            if (type == null || value is DBNull) return value;
            // BIT(64) fills all 64 bits: its value is the same bits as an Int64.
            return value is ulong bits && type == typeof(long) ? unchecked((long)bits) : Convert.ChangeType(value, type, CultureInfo.InvariantCulture);
        }

        public override DataTable GetSchemaTable()
        {
            var schema = Inner.GetSchemaTable();
            if (schema == null) return null;
            foreach (DataRow row in schema.Rows)
            {
                var type = DevartType((int)row["ColumnOrdinal"]);
                if (type != null) row["DataType"] = type;
            }
            return schema;
        }

        public override bool NextResult()
        {
            _types = null;
            return Inner.NextResult();
        }
    }
}
