/*
 * Lists SQL Server type names, plus aliases such as boolean, currency and integer, that FromSql
 * compares with the lower-cased name captured by REGEX. Names not listed here become text.
 */
namespace Dornetor.Enums
{
    /// <summary>
    /// SQL Server type names as InternalType reads them, in lower case.
    /// </summary>
    public struct SqlServerType
    {
        public const string Bigint = "bigint";
        public const string Binary = "binary";
        public const string Bit = "bit";
        public const string Boolean = "boolean";
        public const string Char = "char";
        public const string Currency = "currency";
        public const string Date = "date";
        /// <summary>
        /// Datetime gives the deprecated datetime_old kind so ToSql writes datetime back, while
        /// datetime2 gives the current datetime kind.
        /// </summary>
        public const string DateTime = "datetime";
        public const string DateTimeOffset = "datetimeoffset";
        public const string Datetime2 = "datetime2";
        public const string Decimal = "decimal";
        public const string Float = "float";
        public const string Int = "int";
        /// <summary>
        /// Unlike int, which gives int32, integer gives int64, the same as bigint.
        /// </summary>
        public const string Integer = "integer";
        public const string Money = "money";
        public const string Nchar = "nchar";
        public const string Ntext = "ntext";
        public const string Numeric = "numeric";
        public const string Nvarchar = "nvarchar";
        public const string Real = "real";
        public const string Rowversion = "rowversion";
        public const string SmallDateTime = "smalldatetime";
        public const string Smallcurrency = "smallcurrency";
        public const string Smallint = "smallint";
        public const string Smallmoney = "smallmoney";
        public const string Text = "text";
        public const string Time = "time";
        /// <summary>
        /// Timestamp and rowversion are read as int64 row versions rather than as dates.
        /// </summary>
        public const string Timestamp = "timestamp";
        public const string Tinyint = "tinyint";
        public const string Uniqueidentifier = "uniqueidentifier";
        public const string Varbinary = "varbinary";
        public const string Varchar = "varchar";
        public const string Xml = "xml";
    }
}
