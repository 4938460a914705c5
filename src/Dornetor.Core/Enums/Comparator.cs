/*
 * Names the comparison operators as string constants, each value being its member's name in lower
 * case, so an operator can be stored, sent and compared as plain text rather than as an enum
 * number.
 */
using Dornetor.Json;
using System;
using System.Xml.Serialization;

namespace Dornetor.Enums
{
	/// <summary>
	/// Because these are string constants in an open class, nothing here checks a string against
	/// this list.
	/// </summary>
	public class Comparator
	{
		public const String Contains = "contains";
		public const String NotContain = "notcontain";
		public const String EndsWith = "endswith";
		public const String Equals = "equals";
		public const String NotEqual = "notequal";
		public const String GreaterThan = "greaterthan";
		public const String GreaterThanOrEqual = "greaterthanorequal";
		public const String LessThan = "lessthan";
		public const String LessThanOrEqual = "lessthanorequal";
		public const String IsEmpty = "isempty";
		public const String IsNotEmpty = "isnotempty";
		public const String IsNotNull = "isnotnull";
		public const String IsNull = "isnull";
		public const String None = "none";
		public const String StartsWith = "startswith";
		public const String NotStartWith = "notstartwith";
		public const String NotEndWith = "notendwith";
		public const String Between = "between";
		public const String OneOf = "oneof";
		public const String NotOneOf = "notoneof";
	}
}
