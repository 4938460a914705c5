/*
 * Translates between the public lowercase type names declared here and InternalType values, in
 * both directions. ToInternalType picks one internal type per name, and FromInternalType switches
 * on the InternalType's Enum string, folding several internal types into one public name. Null
 * passes through as null either way.
 */
using System;
using Dornetor.Exceptions;

namespace Dornetor.Types
{
    public struct PublicType
    {
        public const string Boolean = "boolean";
        public const string Integer = "integer";
        public const string Decimal = "decimal";
        public const string ScientificNumber = "scientific_number";
        public const string Percentage = "percentage";
        public const string Money = "money";
        public const string Date = "date";
        public const string DateTime = "datetime";
        public const string DateTimeOffset = "datetimeoffset";
        public const string Time = "time";
        public const string Duration = "duration";
        public const string Guid = "guid";
        public const string Characters = "characters";
        public const string UnicodeCharacters = "unicode_characters";
        public const string UnlimitedCharacters = "unlimited_characters";
        public const string UnlimitedUnicodeCharacters = "unlimited_unicode_characters";
        public const string Json = "json";

        /// <summary>
        /// Matching is exact and case-sensitive, so a name outside the list, including "Integer",
        /// throws DornetorException with the name stored under "DataTypeName"; "integer" yields
        /// Int64 and "scientific_number" yields Double.
        /// </summary>
        public static InternalType ToInternalType(string pubType)
        {
            return pubType switch
            {
                null => null,
                Boolean => InternalType.Boolean,
                Integer => InternalType.Int64,
                Decimal => InternalType.Decimal,
                ScientificNumber => InternalType.Double,
                Percentage => InternalType.Percentage,
                Money => InternalType.Money,
                Date => InternalType.Date,
                DateTime => InternalType.DateTime,
                DateTimeOffset => InternalType.DateTimeOffset,
                Time => InternalType.Time,
                Duration => InternalType.Duration,
                Json => InternalType.Json,
                Guid => InternalType.Guid,
                Characters => InternalType.TextSimple,
                UnicodeCharacters => InternalType.Text,
                UnlimitedCharacters => InternalType.TextSimpleMax,
                UnlimitedUnicodeCharacters => InternalType.TextMax,
                _ => throw new DornetorException(CommonExceptionCodes.InvalidPublicType, null) { { "DataTypeName", pubType } }
            };
        }

        /// <summary>
        /// Because the mapping is many-to-one, a round trip can change the internal type: an
        /// "int32" type becomes "integer", which ToInternalType turns into Int64.
        /// </summary>
        public static string FromInternalType(InternalType internalType)
        {
            // A null InternalType becomes "" and so returns null. For the text types the Length
            // decides the name: textsimple with Length 1 to 8000 gives "characters" and text with
            // 1 to 4000 gives "unicode_characters", while 0, a negative Length or, say, 5000 for
            // text gives the unlimited variant. Any Enum not listed throws with
            // GenericContactDornetor.
            return (internalType?.Enum ?? "") switch
            {
                "" => null,
                "bit" => Boolean,
                "int16" or "int32" or "int64" or "byte" or "id" => Integer,
                "single" or "double" => ScientificNumber,
                "decimalstrict" => Decimal,
                "duration" => Duration,
                "percentage" => Percentage,
                "money" or "moneysmall" => Money,
                "date" => Date,
                "datetimesmall" or "datetime" or "datetime_old" => DateTime,
                "datetimeoffset" => DateTimeOffset,
                "time" => Time,
                "guid" => Guid,
                "json" => Json,
                "textsimple" => internalType.Length > 0 && internalType.Length <= 8000 ? Characters : UnlimitedCharacters,
                "text" => internalType.Length > 0 && internalType.Length <= 4000 ? UnicodeCharacters : UnlimitedUnicodeCharacters,
                _ => throw new DornetorException(CommonExceptionCodes.GenericContactDornetor, null)
            };
        }
    }
}
