using System.Data;

using Dornetor.Types;

namespace Dornetor {
    public static class DateColumnExtensions {
        /// <summary>
        /// A null internalType leaves the column at its default type; the UniqueKey flag is only an
        /// extended property, not a constraint.
        /// </summary>
        public static DataColumn Add(this DataColumnCollection columns, string columnName, InternalType internalType, bool uniqueKey = false) {
            var column = new DataColumn(columnName);
            internalType?.UpdateDataColumn(column);
            if (uniqueKey) {
                column.ExtendedProperties.Add("UniqueKey", true);
            }
            columns.Add(column);
            return column;
        }

        /// <summary>
        /// Wraps the type name in an InternalType and defers to the overload above.
        /// </summary>
        public static DataColumn Add(this DataColumnCollection columns, string columnName, string internalType, bool uniqueKey = false) {
            return columns.Add(columnName, new InternalType(internalType), uniqueKey: uniqueKey);
        }
    }
}
