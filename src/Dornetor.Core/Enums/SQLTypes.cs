/*
 * Oracle column type names for .NET value types, as string constants plus a method that builds a
 * number type from a precision and scale.
 */
using System;

namespace Dornetor.Enums
{
    public struct SQLTypes
    {
        public struct Oracle
        {
            public const string Boolean = "number(1)";
            public const string Byte = "number(3)";
            public const string Int16 = "number(5)";
            public const string Int32 = "number(10)";
            public const string Int64 = "number(19)";
            public const string Single = "binary_float";
            public const string Double = "binary_double";
            /// <summary>
            /// An instance method, so it needs a value such as new SQLTypes.Oracle(); Decimal(10,
            /// 2) returns number(10,2).
            /// </summary>
            public string Decimal(int length, int scale)
            {
                return string.Format("number({0},{1})", length, scale);
            }
        }
    }
}
