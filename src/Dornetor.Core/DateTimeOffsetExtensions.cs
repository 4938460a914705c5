/*
 * Formats DateTimeOffset values, or nullable ones that give null when empty, as ISO-style text,
 * either keeping the offset or shifted to UTC.
 */
using System;
using System.Globalization;

namespace Dornetor {
    public static class DateTimeOffsetExtensions {
        public static string ToISOString(this DateTimeOffset dateTimeOffset) {
            // A zero offset ends in Z. Any other offset is written by zzz, for example
            // ...0000000+02:00.
            return dateTimeOffset.Offset == TimeSpan.Zero ? dateTimeOffset.ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ", CultureInfo.InvariantCulture) : dateTimeOffset.ToString("yyyy-MM-ddTHH:mm:ss.fffffffzzz", CultureInfo.InvariantCulture);
        }

        public static string ToISOString(this DateTimeOffset? dateTimeOffset) {
            return (dateTimeOffset.HasValue ? dateTimeOffset.Value.ToISOString() : null);
        }

        public static string ToUTCString(this DateTimeOffset dateTimeOffset) {
            // UtcDateTime shifts the value to UTC first, so the Z suffix is correct for any
            // offset.
            return dateTimeOffset.UtcDateTime.ToString("yyyy-MM-ddTHH:mm:ss.fffffffZ");
        }

        public static string ToUTCString(this DateTimeOffset? dateTimeOffset) {
            return (dateTimeOffset.HasValue ? dateTimeOffset.Value.ToUTCString() : null);
        }
    }
}
