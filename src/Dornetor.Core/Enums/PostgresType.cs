/*
 * Lists PostgreSQL type names that FromPostgres compares, after lower-casing, with the name
 * captured by POSTGRES_REGEX; names not listed here become text.
 */
namespace Dornetor.Enums
{
    /// <summary>
    /// PostgreSQL type names as InternalType reads them, in lower case.
    /// </summary>
    public struct PostgresType
    {
        public const string Bigint = "bigint";
        public const string Bigserial = "bigserial";
        public const string Boolean = "boolean";
        public const string Bpchar = "bpchar";
        public const string Bytea = "bytea";
        public const string Char = "char";
        public const string Character = "character";
        /// <summary>
        /// Two-word names arrive whole because the regex name group allows a space and a second
        /// word, as in "double precision".
        /// </summary>
        public const string CharacterVarying = "character varying";
        public const string Date = "date";
        public const string Decimal = "decimal";
        public const string DoublePrecision = "double precision";
        public const string Integer = "integer";
        /// <summary>
        /// An interval becomes a duration in microseconds, replacing any parameters from the name.
        /// </summary>
        public const string Interval = "interval";
        public const string Json = "json";
        public const string Money = "money";
        public const string Numeric = "numeric";
        public const string Real = "real";
        public const string Serial = "serial";
        public const string Smallint = "smallint";
        public const string Smallserial = "smallserial";
        public const string Text = "text";
        public const string Time = "time";
        /// <summary>
        /// Timestamp becomes DateTimeOffset only with a "with time zone" suffix, and DateTime
        /// otherwise.
        /// </summary>
        public const string Timestamp = "timestamp";
        public const string Uuid = "uuid";
        public const string Varchar = "varchar";
    }
}
