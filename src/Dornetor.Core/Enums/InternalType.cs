/*
 * Names each internal type kind as a lower-case string and sorts the kinds into arrays.
 * Types.InternalType lower-cases its own name and compares it with these constants in its
 * switches. It tests group membership with Contains for IsInteger, IsNumber, IsDate, IsText,
 * IsSupported and IsDeprecated. GetCommon also reads the order of the Numbers and Dates arrays.
 */
using Dornetor.Json;
using System;
using System.Linq;
using System.Xml.Serialization;

namespace Dornetor.Enums
{
	public struct InternalType
	{        

        public const String Boolean = "bit";
		public const String Byte = "byte";
		public const String Int16 = "int16";
		public const String Int32 = "int32";
		public const String Int64 = "int64";
		public const String Single = "single";
		public const String Double = "double";
		/// <summary>
		/// Decimal and DecimalStrict are one string, so both select the same switch cases; FromSql
		/// and FromPostgres turn "decimal" and "numeric" into it.
		/// </summary>
		public const String Decimal = "decimalstrict";
		public const String DecimalStrict = Decimal;
		public const String Percentage = "percentage";
		public const String Money = "money";
		public const String MoneySmall = "moneysmall";
		public const String Date = "date";
		public const String DateTime = "datetime";
        public const String DateTimeOld = "datetime_old";
        public const String DateTime_old = DateTimeOld;
        public const String DateTimeSmall = "datetimesmall";
		public const String DateTimeOffset = "datetimeoffset";
		public const String Time = "time";
		public const String Duration = "duration";
		public const String Id = "id";
		public const String Guid = "guid";
		public const String Binary = "binary";
		public const String VarBinary = "varbinary";
		public const String SqlServerVarbinary = VarBinary;
        public const String TextSimple = "textsimple";
        public const String Text = "text";
		public const String Json = "json";
       

           

       

        /// <summary>
        /// Integers must stay declared above Numbers, which concatenates it during static
        /// initialization. GetCommon treats Numbers order as widening, so bit with int64 gives
        /// int64, and double with decimalstrict gives decimalstrict.
        /// </summary>
        public static String[] Integers = { Boolean, Byte, Int16, Int32, Int64, Duration };
		public static String[] Numbers = Integers.Concat(new[] { MoneySmall, Single, Money, Double, Percentage, Decimal }).ToArray();
		/// <summary>
		/// Dates follows the same rule, so date combined with datetime gives datetime.
		/// </summary>
		public static String[] Dates = { Date, DateTimeSmall, DateTimeOld, DateTime, DateTimeOffset };
		public static String[] Texts = { Guid, Json, Text, TextSimple };
		public static String[] Moneys = { Money, MoneySmall };
        /// <summary>
        /// A name in neither Supported nor Deprecated, such as binary or varbinary, makes
        /// IsForbidden true.
        /// </summary>
        public static String[] Supported = { Boolean, Date, DateTime, DateTimeOffset, Decimal, Double, Duration, Guid, Int64, Json, Money, Percentage, Text, TextSimple, Time };
        public static String[] Deprecated = { Id, Byte, Int16, Int32, MoneySmall, Single, DateTimeSmall, DateTimeOld };
    }
}
