/*
 * Holds the en-US culture as a shared, read-only default CultureInfo.
 */
using System.Globalization;

namespace Dornetor {
    public static class Constants {
        public const string DefaultCultureCode = "en-US";
        public readonly static CultureInfo DefaultCulture = CultureInfo.ReadOnly(new CultureInfo(DefaultCultureCode));
    }
}
