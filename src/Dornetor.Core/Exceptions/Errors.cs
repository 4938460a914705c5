using Dornetor.Enums;

namespace Dornetor.Exceptions
{
    /// <summary>
    /// Names under which the type conversions report their codes; the codes are those of ErrorCodes.
    /// </summary>
    public struct Errors
    {
        public const int ValueNotBoolean = ErrorCodes.Convert.ToBoolean;
        public const int ValueNotInteger = ErrorCodes.Convert.ToInteger;
        public const int ValueNotNumeric = ErrorCodes.Convert.ToNumber;
        public const int ValueNotDate = ErrorCodes.Convert.ToDate;
        public const int ValueNotDateTime = ErrorCodes.Convert.ToDateTime;
        public const int ValueNotTime = ErrorCodes.Convert.ToTime;
        public const int UnableToConvertValue = ErrorCodes.Convert.UnknownConvertError;
        public const int UnknownInternalDataType = ErrorCodes.UnsupportedDataType;
    }

    /// <summary>
    /// Names under which the public types report their codes; the codes are those of ErrorCodes.
    /// </summary>
    public struct CommonExceptionCodes
    {
        public const int InvalidPublicType = ErrorCodes.API.Global.InvalidDataType;
        public const int GenericContactDornetor = ErrorCodes.UnexpectedSituation;
    }
}
