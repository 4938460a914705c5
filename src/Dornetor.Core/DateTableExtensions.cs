/*
 * Shifts a DataTable's date values into a given time zone, in place. DateTimeOffset columns have
 * every non-null value converted: the instant stays the same and only the offset changes. DateTime
 * columns have only their UTC-kind values converted.
 */
using System;
using System.Data;

namespace Dornetor {
    public static class DateTableExtensions {
        public static void ConvertDateTimeOffets(this DataTable table, TimeZoneInfo timeZoneInfo) {
            foreach (DataColumn column in table.Columns) {
                if (column.DataType == typeof(DateTimeOffset)) {
                    foreach (DataRow row in table.Rows) {
                        if (!row.IsNull(column)) {
                            row[column] = TimeZoneInfo.ConvertTime((DateTimeOffset)row[column], timeZoneInfo);
                        }
                    }
                } else if (column.DataType == typeof(DateTime)) {
                    foreach (DataRow row in table.Rows) {
                        if (!row.IsNull(column)) {
                            var dateTime = (DateTime)row[column];
                            // Local and Unspecified values are left as stored, since their zone
                            // cannot be known.
                            if (dateTime.Kind == DateTimeKind.Utc) {
                                row[column] = TimeZoneInfo.ConvertTime(dateTime, timeZoneInfo);
                            }
                        }
                    }
                }
            }
        }
    }
}
