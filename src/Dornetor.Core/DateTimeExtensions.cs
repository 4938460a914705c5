/*
 * Formats a DateTime, or a nullable one that gives null when empty, as date and time with seven
 * fraction digits and no zone.
 */
using System;

namespace Dornetor {
    public static class DateTimeExtensions {
        public static string ToISOString(this DateTime dateTime) {
            return dateTime.ToString("yyyy-MM-dd HH:mm:ss.fffffff");
        }

        public static string ToISOString(this DateTime? dateTime) {
            return (dateTime.HasValue ? dateTime.Value.ToISOString() : null);
        }
    }
}
