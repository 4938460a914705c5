/*
 * Keys for extended properties attached to columns and tables, as string constants; column keys
 * are built with nameof, while table keys are lowercase literals.
 */
namespace Dornetor.Enums
{
    /// <summary>
    /// Each value equals its member name, so ColumnSize is "ColumnSize", and renaming a member also
    /// changes the key it stands for.
    /// </summary>
    public struct ColumnExtendedProperty
    {
        public const string ColumnSize = nameof(ColumnSize);
        public const string ContainsArrays = nameof(ContainsArrays);
        public const string DataTypeName = nameof(DataTypeName);
        public const string Identifier = nameof(Identifier);
        public const string InternalType = nameof(InternalType);
        public const string NumericPrecision = nameof(NumericPrecision);
        public const string NumericScale = nameof(NumericScale);
        public const string SourceType = nameof(SourceType);
        public const string SqlFullType = nameof(SqlFullType);
        public const string UniqueKey = nameof(UniqueKey);
    }

    /// <summary>
    /// Five keys share the rowcount prefix; the others name preview state.
    /// </summary>
    public struct TableExtendedProperty
    {
        public const string RowCountOriginal = "rowcountoriginal";
        public const string RowCountProcessed = "rowcountprocessed";
        public const string RowCountLoaded = "rowcountloaded";
        public const string RowCountNotLoaded = "rowcountnotloaded";
        public const string RowCountLoadedWithError = "rowcountloadedwitherror";
        public const string UnableToPreview = "unabletopreview";
        /// <summary>
        /// The value previewstate differs from the member name State.
        /// </summary>
        public const string State = "previewstate";
    }
}
