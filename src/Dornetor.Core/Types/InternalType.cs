using Dornetor.Enums;
using Dornetor.Exceptions;
using Dornetor.Resources;
using Dornetor.Types;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Globalization;
using System.Linq;
using System.Text.RegularExpressions;

namespace Dornetor.Types
{
  /// <summary>
  /// Represents an Dornetor internal data type. May include length and currency.
  /// </summary>
  public class InternalType
  {
    #region Constants
    /// <summary>
    /// Regular Expression used to determine an internal type.
    /// </summary>
    public static Regex REGEX = new Regex("^(\\w+)(\\((.+)\\))?$");

    /// <summary>
    /// Regular Expression used to validate currency codes.
    /// </summary>
    public static Regex CURRENCY_REGEX = new Regex("^[A-Z]{3}$");

    /// <summary>
    /// Regular Expression used to validate duration unit codes.
    /// </summary>
    public static Regex UNIT_REGEX = new Regex("^[a-z]*$");

    /// <summary>
    /// Represents a "bit" Boolean (true or false).
    /// </summary>
    public static readonly InternalType Boolean = new InternalType(Dornetor.Enums.InternalType.Boolean);

    /// <summary>
    /// Represents a long (int64) integer.
    /// </summary>
    public static readonly InternalType Int64 = new InternalType(Dornetor.Enums.InternalType.Int64);

    /// <summary>
    /// Represents a double float value.
    /// </summary>
    public static readonly InternalType Double = new InternalType(Dornetor.Enums.InternalType.Double);

    /// <summary>
    /// Represents a strict decimal value with high precision.
    /// </summary>
    public static readonly InternalType Decimal = new InternalType(Dornetor.Enums.InternalType.DecimalStrict);

    /// <summary>
    /// Represents a percentage value.
    /// </summary>
    public static readonly InternalType Percentage = new InternalType(Dornetor.Enums.InternalType.Percentage);

    /// <summary>
    /// Represents a monetary value.
    /// </summary>
    public static readonly InternalType Money = new InternalType(Dornetor.Enums.InternalType.Money);

    /// <summary>
    /// Represents a date value.
    /// </summary>
    public static readonly InternalType Date = new InternalType(Dornetor.Enums.InternalType.Date);

    /// <summary>
    /// Represents a date and time value.
    /// </summary>
    public static readonly InternalType DateTime =
        new InternalType(Dornetor.Enums.InternalType.DateTime);

    /// <summary>
    /// Represents a date, time and timezone offset value.
    /// </summary>
    public static readonly InternalType DateTimeOffset =
        new InternalType(Dornetor.Enums.InternalType.DateTimeOffset);

    /// <summary>
    /// Represents a time value.
    /// </summary>
    public static readonly InternalType Time = new InternalType(Dornetor.Enums.InternalType.Time);

    /// <summary>
    /// Represents a duration value.
    /// </summary>
    public static readonly InternalType Duration =
        new InternalType(Dornetor.Enums.InternalType.Duration);

    /// <summary>
    /// Represents a global unique identifier (GUID).
    /// </summary>
    public static readonly InternalType Guid =
      new InternalType(Dornetor.Enums.InternalType.Guid);

    /// <summary>
    /// Represents any short textual string value.
    /// </summary>
    public static readonly InternalType TextSimple =
      new InternalType(Dornetor.Enums.InternalType.TextSimple, 250);

    /// <summary>
    /// Represents any short textual string value.
    /// </summary>
    public static readonly InternalType Text = new InternalType(Dornetor.Enums.InternalType.Text, 250);

    /// <summary>
    /// Represents virtually any textual string value.
    /// </summary>
    public static readonly InternalType TextSimpleMax =
      new InternalType(Dornetor.Enums.InternalType.TextSimple, -1);

    /// <summary>
    /// Represents virtually any textual string value.
    /// </summary>
    public static readonly InternalType TextMax =
      new InternalType(Dornetor.Enums.InternalType.Text, -1);

    /// <summary>
    /// Represents any JSON textual value.
    /// </summary>
    public static readonly InternalType Json =
      new InternalType(Dornetor.Enums.InternalType.Json);

    /// <summary>
    /// Provides a read only set of predefined types that are generally used in practice.
    /// These types do not need to be specified.
    /// </summary>
    public sealed class Presets
     {
        /// <summary>
        /// Default constructor.
        /// </summary>
        public Presets()
        {
        }

        /// <summary>
        /// Represents a text value up to 320 characters, used for email addresses.
        /// </summary>
        public static readonly InternalType Email = new InternalType(Dornetor.Enums.InternalType.Text, 320);

        /// <summary>
        /// Represents a text value up to 2083 characters, used for URLs.
        /// </summary>
        public static readonly InternalType Url = new InternalType(Dornetor.Enums.InternalType.Text, 2083);

        /// <summary>
        /// Represents a duration value in nanoseconds.
        /// </summary>
        public static readonly InternalType Nanoseconds =
          new InternalType(Dornetor.Enums.InternalType.Duration, "nanoseconds");

        /// <summary>
        /// Represents a duration value in milliseconds.
        /// </summary>
        public static readonly InternalType Milliseconds =
          new InternalType(Dornetor.Enums.InternalType.Duration, "milliseconds");

        /// <summary>
        /// Represents a duration value in seconds.
        /// </summary>
        public static readonly InternalType Seconds =
          new InternalType(Dornetor.Enums.InternalType.Duration, "seconds");

        /// <summary>
        /// Represents a duration value in minutes.
        /// </summary>
        public static readonly InternalType Minutes =
          new InternalType(Dornetor.Enums.InternalType.Duration, "minutes");

        /// <summary>
        /// Represents a duration value in hours.
        /// </summary>
        public static readonly InternalType Hours =
          new InternalType(Dornetor.Enums.InternalType.Duration, "hours");

        /// <summary>
        /// Represents a duration value in days.
        /// </summary>
        public static readonly InternalType Days =
          new InternalType(Dornetor.Enums.InternalType.Duration, "days");
    }
    #endregion

    #region Variables
    /// <summary>
    /// Represents the internal type enume code in lower case.
    /// </summary>
    public readonly string Enum;

    /// <summary>
    /// Represents the maximum length of the internal type. The value -1 means "Unlimited".
    /// </summary>
    public readonly int Length;

    /// <summary>
    /// Represents the decimal scale of the internal type (after comma or dot).
    /// </summary>
    public readonly int Scale;

    /// <summary>
    /// Represents the currency of the internal type.
    /// </summary>
    public readonly string Currency;

    /// <summary>
    /// Represents the duration unit of the internal type.
    /// </summary>
    public readonly string Unit;
    #endregion

    #region Constructors
    /// <summary>
    /// Instanciates an internal type from the provided type and parameters.
    /// </summary>
    /// <param name="internalType">Internal type, e.g. "bit" or "decimal(19,4)"</param>
    /// <param name="parameters">Internal type parameters, e.g. (19,4).</param>
    public InternalType(string internalType, params object[] parameters)
    {
      // The pattern is a word-character name followed by an optional parenthesised list. Group 1
      // holds the name and group 3 the inner text, so "binary(16)" gives "binary" and "16". A
      // space before the parenthesis makes the match fail, and the constructor throws.
      Match m = InternalType.REGEX.Match(internalType);
      if (m.Success == false)
        throw new DornetorException("Invalid internal type.") { { "InternalType", internalType } };

      // The name is stored lower-cased, so "Int64" and "int64" build equal types. The switch and
      // every later comparison rely on this form.
      this.Enum = m.Groups[1].Value.ToLower();

      // Parameters inside the parentheses are used only when the caller passes none. Explicit
      // arguments win, so new InternalType("decimal(19,4)", 10, 2) yields decimal(10,2).
      if (parameters != null && parameters.Length == 0)
      {
        if (m.Groups[3].Success)
        {
          // Parameters stay strings here and ObjectToInteger parses them later. "decimal(19, 4)"
          // gives "19" and " 4", and the leading space still parses to 4.
          parameters = m.Groups[3].Value?.Split(',');
        }
      }

      // Enums without a case here keep Length and Scale at 0 and Currency and Unit at null,
      // whatever parameters were given.
      switch (this.Enum)
      {
        case Dornetor.Enums.InternalType.TextSimple:
        case Dornetor.Enums.InternalType.SqlServerVarbinary:
          if (parameters.Length > 0)
            this.Length = this.ObjectToInteger(parameters[0]);

          // Lengths outside 1..8000 are stored as 0, which ToString and the SQL mappers render as
          // max or unlimited. "varchar(max)" parses "max" to 0 and lands here too, so such names
          // round-trip.
          if (this.Length <= 0 || this.Length > 8000)
            this.Length = 0;
          break;

        case Dornetor.Enums.InternalType.Text:
          if (parameters.Length > 0)
            this.Length = this.ObjectToInteger(parameters[0]);

          // Same rule as above but capped at 4000, the nvarchar limit in SQL Server where each
          // character takes two bytes. Both 4001 and -1 become 0, meaning unlimited.
          if (this.Length <= 0 || this.Length > 4000)
            this.Length = 0;
          break;

        case Dornetor.Enums.InternalType.Percentage:
        case Dornetor.Enums.InternalType.DecimalStrict:
          // Both precision and scale are needed. A single parameter such as "decimal(10)" leaves
          // Length at 0 and falls to the 28,9 default below.
          if (parameters.Length >= 2)
          {
            this.Length = this.ObjectToInteger(parameters[0]);
            this.Scale = this.ObjectToInteger(parameters[1]);
          }

          if (this.Length <= 0)
          {
            // The default of precision 28 with 9 fractional digits leaves 19 digits for the whole
            // part. WithMaxLength also lands here, because it passes -1.
            this.Length = 28;
            this.Scale = 9;
          }
          else
          {
            // 28 is the cap because System.Decimal holds 28 to 29 significant digits. Scale is
            // then kept within 0..Length, so (40,50) becomes (28,28) and (10,-2) becomes (10,0).
            if (this.Length > 28)
              this.Length = 28;

            if (this.Scale < 0)
              this.Scale = 0;
            else if (this.Scale > this.Length)
              this.Scale = this.Length;
          }
          break;

        case Dornetor.Enums.InternalType.Guid:
          // 36 is the length of a GUID in its hyphenated text form.
          this.Length = 36;
          break;

        case Dornetor.Enums.InternalType.Duration:
          if (parameters.Length >= 1 && parameters[0] != null)
            this.Unit = UNIT_REGEX.Match(parameters[0].ToString()).Value;

          // "seconds" is the unit when no parameter is given, as for the plain "duration" name and
          // the Duration field.
          if (this.Unit == null)
            this.Unit = "seconds";
          break;

        case Dornetor.Enums.InternalType.Money:
          // Length and scale are fixed at 19,4, as for SQL Server money. The only parameter read
          // here is a three-letter upper-case currency code such as "EUR".
          this.Length = 19;
          this.Scale = 4;

          if (parameters.Length >= 1 && parameters[0] != null)
            this.Currency = CURRENCY_REGEX.Match(parameters[0].ToString()).Value;

          // USD is the currency when no parameter is given, so the Money field and a bare "money"
          // name both carry USD.
          if (this.Currency == null)
            this.Currency = "USD";
          break;

        case Dornetor.Enums.InternalType.MoneySmall:
          // Fixed at 10,4 as for SQL Server smallmoney. Parameters are ignored and no currency is
          // set.
          this.Length = 10;
          this.Scale = 4;
          break;

        case Dornetor.Enums.InternalType.Binary:
          if (parameters.Length >= 1)
            this.Length = this.ObjectToInteger(parameters[0]);

          // Unlike text, a missing or invalid binary length becomes 8000 rather than 0, so binary
          // always carries an explicit size.
          if (this.Length <= 0 || this.Length > 8000)
            this.Length = 8000;
          break;
      }
    }

    /// <summary>
    /// Default empty constructor.
    /// </summary>
    private InternalType()
    {
    }
    #endregion

    #region Static Methods
    /// <summary>
    /// Converts a string type to an internal type (i.e. InternalType.Parse(type)). Check for
    /// null value before calling this method when possible.
    /// </summary>
    /// <param name="internalType">The type to convert.</param>
    /// <returns>An equivalent internal type object.</returns>
    public static implicit operator InternalType(string internalType)
    {
      // null maps to null, so nullable type names can be assigned without a check.
      if (internalType == null)
        return null;

      // Names starting with "System." are read as .NET type names, so "System.Int32" gives the
      // int32 internal type rather than being parsed as an internal type name.
      if (internalType.StartsWith("System."))
        return FromDotNet(internalType);

      return new InternalType(internalType);
    }

    /// <summary>
    /// Converts a string, .NET Type, InternalType, or null value to an InternalType.
    /// </summary>
    /// <param name="type">The conversion source.</param>
    /// <returns>An internal type or null.</returns>
    public static InternalType Parse(object type)
    {
      if (type != null)
      {
        if (type is string)
        {
          string dataType = type.ToString();

          if (dataType.StartsWith("System."))
            return InternalType.FromDotNet(dataType);

          return new InternalType(dataType);
        }

        if (type is InternalType)
          return (InternalType)type;

        // Any other object, a System.Type included, throws; use FromDotNet for .NET types.
        throw new DornetorException("Invalid internal type.");
      }

      return null;
    }

    /// <summary>
    /// Returns a new instance of the internal type with the specified length (returns the same type
    /// when current length is already equals the required length).
    /// </summary>
    /// <param name="length">Required length of the new type. - <see cref="Length"/></param>
    /// <param name="scale">Required scale of the new type. - <see cref="Scale"/></param>
    /// <returns>The same type when length has not been modified or a new instance of the
    /// internal type with the new required length.</returns>
    public InternalType WithLength(int length, int scale = 0)
    {
      // This always builds a new instance, so the constructor rules apply again and
      // Text.WithLength(5000) stores 0 (unlimited). Currency and unit are not carried over,
      // because the first argument is read as a number.
      return new InternalType(this.Enum, length, scale);
    }

    /// <summary>
    /// Returns a new instance of the internal type with the maximum length (returns the same type
    /// when current length is already equals to the maximum length).
    /// </summary>
    /// <returns>The same type when length has not been modified or a new instance of the
    /// internal type with the maximum required length.</returns>
    public InternalType WithMaxLength()
    {
      // -1 means unlimited only for the text kinds, where it is stored as 0. Decimals fall back to
      // 28,9 and binary to 8000.
      return new InternalType(this.Enum, -1);
    }
    #endregion

    #region Type Check
    /// <summary>
    /// Check if the internal type matches the specified internal type enum.
    /// </summary>
    /// <param name="internalTypeEnum">The expected internal type enum.</param>
    /// <returns>True if the type matches, otherwise false.</returns>
    public bool Is(string internalTypeEnum)
    {
      return string.Equals(this.Enum, internalTypeEnum);
    }

    /// <summary>
    /// Check if the internal type matches the specified internal type enum.
    /// </summary>
    /// <param name="internalType">The internal type to check.</param>
    /// <param name="internalTypeEnum">The expected internal type enum.</param>
    /// <returns>True if the type matches, otherwise false.</returns>
    public static bool Is(InternalType internalType, string internalTypeEnum)
    {
      return string.Equals(internalType?.Enum, internalTypeEnum);
    }

    /// <summary>
    /// Check if the internal type matches the specified internal type enum.
    /// </summary>
    /// <param name="internalType">The internal type to check.</param>
    /// <param name="internalTypeEnum">The expected internal type enum.</param>
    /// <returns>True if the type matches, otherwise false.</returns>
    public static bool Is(string internalType, string internalTypeEnum)
    {
       // The string is parsed first, so only its name part is compared and parameters do not
       // affect the result.
       return string.Equals(InternalType.Parse(internalType)?.Enum, internalTypeEnum);
    }
    #endregion

    #region Groups
    /// <summary>
    /// Determines if the current type is an integer.
    /// </summary>
    /// <returns>True if current type is an integer, otherwise false.</returns>
    public bool IsInteger()
    {
      return Dornetor.Enums.InternalType.Integers.Contains(this.Enum);
    }

    /// <summary>
    /// Determines if the provided internal type is an integer.
    /// </summary>
    /// <param name="internalType">The type to analyze.</param>
    /// <returns>True if the provided type is an integer, otherwise false.</returns>
    public static bool IsInteger(InternalType internalType)
    {
      if (internalType == null)
        return false;

      return internalType.IsInteger();
    }

    /// <summary>
    /// Determines if the provided internal type is an integer.
    /// </summary>
    /// <param name="internalTypeEnum">The internal type enum to analyze.</param>
    /// <returns>True if the provided internal type enum is an integer, otherwise false.</returns>
    public static bool IsInteger(string internalTypeEnum)
    {
      return IsInteger(InternalType.Parse(internalTypeEnum));
    }

    /// <summary>
    /// Determines if the current type is a number.
    /// </summary>
    /// <returns>True if current type is a number, otherwise false.</returns>
    public bool IsNumber()
    {
      return Dornetor.Enums.InternalType.Numbers.Contains(this.Enum);
    }

    /// <summary>
    /// Determines if the provided internal type is a number.
    /// </summary>
    /// <param name="internalType">The type to analyze.</param>
    /// <returns>True if the provided type is a number, otherwise false.</returns>
    public static bool IsNumber(InternalType internalType)
    {
      if (internalType == null)
        return false;

      return internalType.IsNumber();
    }

    /// <summary>
    /// Determines if the provided internal type is a number.
    /// </summary>
    /// <param name="internalTypeEnum">The internal type enum to analyze.</param>
    /// <returns>True if the provided internal type enum is a number, otherwise false.</returns>
    public static bool IsNumber(string internalTypeEnum)
    {
      return IsNumber(InternalType.Parse(internalTypeEnum));
    }

    /// <summary>
    /// Determines if the current type is a date or time.
    /// </summary>
    /// <returns>True if current type is a date or time, otherwise false.</returns>
    public bool IsDate()
    {
      return Dornetor.Enums.InternalType.Dates.Contains(this.Enum);
    }

    /// <summary>
    /// Determines if the provided internal type is a date or time.
    /// </summary>
    /// <param name="internalType">The type to analyze.</param>
    /// <returns>True if the provided type is a date or time, otherwise false.</returns>
    public static bool IsDate(InternalType internalType)
    {
      if (internalType == null)
        return false;

      return internalType.IsDate();
    }

    /// <summary>
    /// Determines if the provided internal type is a date or time.
    /// </summary>
    /// <param name="internalTypeEnum">The internal type enum to analyze.</param>
    /// <returns>True if the provided internal type enum is a date or time, otherwise false.</returns>
    public static bool IsDate(string internalTypeEnum)
    {
      return IsDate(InternalType.Parse(internalTypeEnum));
    }
    #endregion

    #region Text
    /// <summary>
    /// Determines if the current type is a text.
    /// </summary>
    /// <returns>True if current type is a text, otherwise false.</returns>
    public bool IsText()
    {
      return Dornetor.Enums.InternalType.Texts.Contains(this.Enum);
    }

    /// <summary>
    /// Determines if the provided internal type is a text.
    /// </summary>
    /// <param name="internalType">The type to analyze.</param>
    /// <returns>True if the provided type is a text, otherwise false.</returns>
    public static bool IsText(InternalType internalType)
    {
      if (internalType == null)
        return false;

      return internalType.IsText();
    }

    /// <summary>
    /// Determines if the provided internal type is a text.
    /// </summary>
    /// <param name="internalTypeEnum">The internal type enum to analyze.</param>
    /// <returns>True if the provided internal type enum is a text, otherwise false.</returns>
    public static bool IsText(string internalTypeEnum)
    {
      return IsText(InternalType.Parse(internalTypeEnum));
    }

    /// <summary>
    /// Determines if the current type is supported.
    /// </summary>
    /// <returns>True if current type is supported, otherwise false.</returns>
    public bool IsSupported()
    {
      return Dornetor.Enums.InternalType.Supported.Contains(this.Enum);
    }

    /// <summary>
    /// Determines if the current type is deprecated.
    /// </summary>
    /// <returns>True if current type is deprecated, otherwise false.</returns>
    public bool IsDeprecated()
    {
      return Dornetor.Enums.InternalType.Deprecated.Contains(this.Enum);
    }

    /// <summary>
    /// Determines if the current type is neither supported nor deprecated.
    /// </summary>
    /// <returns>True if current type is forbidden, otherwise false.</returns>
    public bool IsForbidden()
    {
      return !Dornetor.Enums.InternalType.Supported.Contains(this.Enum) &&
        !Dornetor.Enums.InternalType.Deprecated.Contains(this.Enum);
    }

    /// <summary>
    /// Returns a string representation of the internal type, including length, precision or
    /// unit/currency conversion details.
    /// </summary>
    /// <returns>A string representation of the internal type.</returns>
    public override string ToString()
    {
      switch (this.Enum)
      {
        case Dornetor.Enums.InternalType.DecimalStrict:
        case Dornetor.Enums.InternalType.Percentage:
          // Decimal and percentage always print both numbers, so the string parses back to the
          // same precision and scale.
          return string.Format("{0}({1},{2})", this.Enum, this.Length, this.Scale);

        case Dornetor.Enums.InternalType.TextSimple:
        case Dornetor.Enums.InternalType.SqlServerVarbinary:
          // An unlimited length (0) prints as "(max)". Parsing that back gives 0 again because
          // "max" is not a number.
          return (this.Length > 0 && this.Length <= 8000 ?
              string.Format("{0}({1})", this.Enum, this.Length) : this.Enum + "(max)");

        case Dornetor.Enums.InternalType.Text:
          return (this.Length > 0 && this.Length <= 4000 ?
              string.Format("{0}({1})", this.Enum, this.Length) : this.Enum + "(max)");

        case Dornetor.Enums.InternalType.Duration:
          // Unit and currency are printed in parentheses so the constructor recovers them on
          // reparse, e.g. "duration(minutes)".
          return (string.IsNullOrWhiteSpace(this.Unit)) ?
            this.Enum : this.Enum + "(" + this.Unit + ")";

        case Dornetor.Enums.InternalType.Money:
          return (string.IsNullOrWhiteSpace(this.Currency)) ?
            this.Enum : this.Enum + "(" + this.Currency + ")";

        case Dornetor.Enums.InternalType.Binary:
          // Binary prints its positive length. Without a length, the constructor would default to
          // 8000 on reparse.
          return (this.Length > 0 ?
              string.Format("{0}({1})", this.Enum, this.Length) : this.Enum);
      }

      return this.Enum;
    }
    #endregion

    #region Label and Description
    /// <summary>
    /// Returns a long localized name for the internal type.
    /// </summary>
    /// <returns>A long localized name for the internal type.</returns>
    public string GetLabel()
    {
      string name = this.GetName();
      string group = this.GetGroup();

      // "group (name)" is returned only when a group exists and differs from the name; types with
      // no group show just their name.
      return (group != null && group != name) ? group + " (" + name + ")" : name;
    }

    /// <summary>
    /// Returns a short localized name for the internal type.
    /// </summary>
    /// <returns>A short localized name for the internal type.</returns>
    public string GetUserLabel()
    {
      string label;

      switch (this.Enum)
      {
        case Dornetor.Enums.InternalType.Byte:
        case Dornetor.Enums.InternalType.Int16:
        case Dornetor.Enums.InternalType.Int32:
        case Dornetor.Enums.InternalType.Int64:
          // All integer widths share one user label.
          label = __("StandardUserDataType_integer");
          break;

        case Dornetor.Enums.InternalType.TextSimple:
          // The resource key depends on whether the length is bounded. A bounded label may contain
          // {0}, which is filled with the length at the end.
          if (this.Length > 0 && this.Length <= 8000)
            label = __("StandardUserDataType_" + this.Enum);
          else
            label = __("StandardUserDataType_" + this.Enum + "(max)");
          break;

        case Dornetor.Enums.InternalType.Text:
          if (this.Length > 0 && this.Length <= 4000)
            label = __("StandardUserDataType_" + this.Enum);
          else
            label = __("StandardUserDataType_" + this.Enum + "(max)");
          break;

        case Dornetor.Enums.InternalType.Duration:
          // The unit name is localized through its own resource, "DurationUnit_" plus the unit,
          // and inserted into the duration label.
          label = string.Format(__("StandardUserDataType_duration"), __("DurationUnit_" + this.Unit));
          break;

        case Dornetor.Enums.InternalType.Money:
          label = string.Format(__("StandardUserDataType_money"), this.Currency);
          break;

        default:
          label = this.GetName();
          break;
      }

      // A {0} in the chosen label receives the length, e.g. 250 for the Text field. Labels without
      // a placeholder are returned as they are.
      return (label != null && label.Contains("{0}")) ? string.Format(label, this.Length.ToString()) : label;
    }

    /// <summary>
    /// Gets the name of the current type.
    /// </summary>
    /// <returns>The type name.</returns>
    public string GetName()
    {
      // Names come from the resource file keyed by the lower-case enum.
      return __("InternalType_" + this.Enum);
    }

    /// <summary>
    /// Gets the name of the group for the current type. Useful to categorize cells on the grid.
    /// </summary>
    /// <returns>The group name.</returns>
    public string GetGroup()
    {
      // Boolean, duration, time and id are tested before the generic lists, so they get these
      // groups whatever list they appear in.
      if (this.Enum == Dornetor.Enums.InternalType.Boolean)
        return __("UserDataType_boolean");

      if (this.Enum == Dornetor.Enums.InternalType.Duration || this.Enum == Dornetor.Enums.InternalType.Time)
        return __("UserDataType_datetime");

      if (this.Enum == Dornetor.Enums.InternalType.Id)
        return __("UserDataType_id");

      if (this.IsText())
        return __("UserDataType_text");

      if (this.IsNumber())
        return __("UserDataType_number");

      if (this.IsDate())
        return __("UserDataType_datetime");

      return null;
    }

    /// <summary>
    /// Gets the complete description of the current type.
    /// </summary>
    /// <returns>The type description.</returns>
    public string GetDescription()
    {
      switch (this.Enum)
      {
        case Dornetor.Enums.InternalType.Text:
        case Dornetor.Enums.InternalType.TextSimple:
          // Text with a length fills the length into the description. Unlimited text uses the
          // "(max)" resource key.
          if (this.Length > 0)
            return string.Format(__("InternalTypeDescription_" + this.Enum), this.Length.ToString());
          else
            return __("InternalTypeDescription_" + this.Enum + "(max)");
      }

      return __("InternalType_" + this.Enum);
    }
    #endregion

    #region Operators and Equality
    /// <summary>
    /// Determines if the current object is equals to another internal type (true when both internal types enum,
    /// length, scale, currency and unit are the same).
    /// </summary>
    /// <param name="obj">The object to compare to.</param>
    /// <returns>True if both objects are equal, otherwise false.</returns>
    public override bool Equals(object obj)
    {
      InternalType other = (InternalType)obj;

      // All five fields must match, so text(100) and text(250) differ, while a parsed "money"
      // equals the Money field because both carry USD.
      return (other == null) ? false :
          string.Equals(this.Enum, other.Enum) &&
          object.Equals(this.Length, other.Length) &&
          object.Equals(this.Scale, other.Scale) &&
          string.Equals(this.Currency, other.Currency) &&
          string.Equals(this.Unit, other.Unit);
    }

    /// <summary>
    /// Determines if the two internal type objects are equal.
    /// </summary>
    /// <param name="a">The first internal type to compare.</param>
    /// <param name="b">The second internal type to compare.</param>
    /// <returns>True if both internal types are equal, otherwise false.</returns>
    public static bool operator ==(InternalType a, InternalType b)
    {
      // is null avoids calling this operator recursively. Two nulls are equal.
      if (a is null)
        return (b is null);

      return a.Equals(b);
    }

    /// <summary>
    /// Determines if the two internal type objects are not equal.
    /// </summary>
    /// <param name="a">The first internal type to compare.</param>
    /// <param name="b">The second internal type to compare.</param>
    /// <returns>True if both internal types are not equal, otherwise false.</returns>
    public static bool operator !=(InternalType a, InternalType b)
    {
      // This is defined through == so the two operators stay consistent.
      return !(a == b);
    }

    /// <summary>
    /// Returns the hash code of the object, from the same five fields that Equals compares.
    /// </summary>
    /// <returns>The hash code.</returns>
    public override int GetHashCode()
    {
      return System.HashCode.Combine(this.Enum, this.Length, this.Scale, this.Currency, this.Unit);
    }
    #endregion

    #region Value Conversion
    /// <summary>
    /// Tries to convert the provided value to the current internal type. Any value that cannot be converted
    /// to this internal type returns false with a conversion error.
    /// </summary>
    /// <param name="value">The value to convert to this internal type.</param>
    /// <param name="convertedValue">The converted value or null when conversion failed.</param>
    /// <param name="error">The potential conversion error.</param>
    /// <param name="culture">Culture info used for formatting.</param>
    /// <param name="strictStringParsing">Tells whether a number can include non-numeric characters or not.</param>
    /// <returns>True if conversion succeeds, otherwise false.</returns>
    public bool TryConvertValue(object value, out object convertedValue, out DornetorException error,
      CultureInfo culture = null, bool strictStringParsing = false)
    {
      // A missing value is a successful conversion to null, not an error.
      if (value == null || value == DBNull.Value)
      {
        convertedValue = null;
        error = null;
        return true;
      }

      if (culture == null)
        culture = Constants.DefaultCulture;

      Type valueNetType = value.GetType();
      Type internalNetType = this.ToDotNet();

      // A value already of the target .NET type skips parsing. The NaN, range, date and length
      // checks further down still apply where a branch has them.
      bool isSameType = object.Equals(valueNetType, internalNetType);
      // isString is false when the target itself is string, so text and JSON targets never take
      // the string-parsing paths.
      bool isString = !isSameType && typeof(string).Equals(valueNetType);
      string trimmedValue = null;

      if (isString)
      {
        trimmedValue = (value as string).Trim();
        // Blank or whitespace-only strings count as missing and convert to null with success.
        if (string.IsNullOrEmpty(trimmedValue))
        {
          convertedValue = null;
          error = null;
          return true;
        }
      }

      try
      {
        switch (this.Enum)
        {
          case Dornetor.Enums.InternalType.Boolean:
            if (isSameType)
            {
              convertedValue = value;
              error = null;
              return true;
            }

            if (isString)
            {
              bool bool_parsed;

              // The trimmed strings "0" and "1" map to false and true. Anything else must be "true"
              // or "false", in any letter case, for bool.TryParse.
              switch (trimmedValue)
              {
                case "0":
                  convertedValue = false;
                  error = null;
                  return true;
                case "1":
                  convertedValue = true;
                  error = null;
                  return true;
              }

              if (bool.TryParse(trimmedValue, out bool_parsed))
              {
                convertedValue = bool_parsed;
                error = null;
                return true;
              }

              convertedValue = null;
              error = new DornetorException(Errors.ValueNotBoolean) { { "Value", value } };
              return false;
            }

            if (value is IConvertible)
            {
              // Numbers become true when non-zero. Types that Convert.ToBoolean cannot handle
              // throw and are reported by the general catch below.
              convertedValue = System.Convert.ToBoolean(value);
              error = null;
              return true;
            }
            break;

          case Dornetor.Enums.InternalType.Int16:
            if (isSameType)
            {
              convertedValue = value;
              error = null;
              return true;
            }

            if (isString)
            {
              short return_int16;

              // The first parse uses the current thread culture. The fallback strips "%" and uses
              // the given culture, so "42%" becomes 42, not 0.42.
              if (Int16.TryParse(trimmedValue, out return_int16))
              {
                convertedValue = return_int16;
                error = null;
                return true;
              }

              if (!strictStringParsing)
              {
                if (Int16.TryParse(trimmedValue.Replace("%", ""), NumberStyles.Integer,
                    culture, out return_int16))
                {
                  convertedValue = return_int16;
                  error = null;
                  return true;
                }
              }

              convertedValue = null;
              error = new DornetorException(Errors.ValueNotInteger) { { "Value", value } };
              return false;
            }

            if (value is IConvertible)
            {
              // Out-of-range values such as 40000 throw OverflowException, which the general catch
              // below turns into a failed conversion.
              convertedValue = System.Convert.ToInt16(value);
              error = null;
              return true;
            }
            break;

          case Dornetor.Enums.InternalType.Int32:
            if (isSameType)
            {
              convertedValue = value;
              error = null;
              return true;
            }

            if (isString)
            {
              int return_int32;

              if (Int32.TryParse(trimmedValue, out return_int32))
              {
                convertedValue = return_int32;
                error = null;
                return true;
              }

              if (!strictStringParsing)
              {
                if (Int32.TryParse(trimmedValue.Replace("%", ""), NumberStyles.Integer,
                    culture, out return_int32))
                {
                  convertedValue = return_int32;
                  error = null;
                  return true;
                }
              }

              convertedValue = null;
              error = new DornetorException(Errors.ValueNotInteger) { { "Value", value } };
              return false;
            }

            if (value is IConvertible)
            {
              convertedValue = System.Convert.ToInt32(value);
              error = null;
              return true;
            }
            break;

          case Dornetor.Enums.InternalType.Int64:
          // Duration and id are stored as long, so they share the Int64 parsing.
          case Dornetor.Enums.InternalType.Duration:
          case Dornetor.Enums.InternalType.Id:
            if (isSameType)
            {
              convertedValue = value;
              error = null;
              return true;
            }

            if (isString)
            {
              long return_int64;

              if (long.TryParse(trimmedValue, out return_int64))
              {
                convertedValue = return_int64;
                error = null;
                return true;
              }

              if (!strictStringParsing)
              {
                if (long.TryParse(trimmedValue.Replace("%", ""), NumberStyles.Integer,
                    culture, out return_int64))
                {
                  convertedValue = return_int64;
                  error = null;
                  return true;
                }
              }

              convertedValue = null;
              error = new DornetorException(Errors.ValueNotInteger) { { "Value", value } };
              return false;
            }

            if (value is IConvertible)
            {
              convertedValue = System.Convert.ToInt64(value);
              error = null;
              return true;
            }
            break;

          case Dornetor.Enums.InternalType.Single:
            float return_single;

            // This is a direct unbox, valid only because the runtime type equals the target .NET
            // type.
            if (isSameType)
              return_single = (float)value;
            else
            {
              if (isString)
              {
                // Parsing first tries the current culture, then, unless strict, the given culture
                // with "%" removed. Both must fail for an error.
                if (!float.TryParse(trimmedValue, out return_single) && (strictStringParsing ||
                    !float.TryParse(trimmedValue.Replace("%", ""), NumberStyles.Float,
                      culture, out return_single)))
                  {
                    convertedValue = null;
                    error = new DornetorException(Errors.ValueNotNumeric) { { "Value", value } };
                    return false;
                  }
              }
              else if (value is IConvertible)
                return_single = System.Convert.ToSingle(value);
              else
              {
                convertedValue = null;
                error = new DornetorException(Errors.ValueNotNumeric) { { "Value", value } };
                return false;
              }
            };

            // NaN and infinity are rejected even though parsing or conversion can produce them,
            // for example from "NaN" text or a double too large for float.
            if (float.IsNaN(return_single) || float.IsInfinity(return_single))
            {
              convertedValue = null;
              error = new DornetorException(Errors.ValueNotNumeric) { { "Value", value } };
              return false;
            }

            convertedValue = return_single;
            error = null;
            return true;

          case Dornetor.Enums.InternalType.Double:
            double return_double;

            if (isSameType)
              return_double = (double)value;
            else
            {
              if (isString)
              {
                if (!double.TryParse(trimmedValue, out return_double) && (strictStringParsing ||
                    !double.TryParse(trimmedValue.Replace("%", ""), NumberStyles.Float,
                      culture, out return_double)))
                  {
                    convertedValue = null;
                    error = new DornetorException(Errors.ValueNotNumeric) { { "Value", value } };
                    return false;
                  }
              }
              else if (value is IConvertible)
                return_double = System.Convert.ToDouble(value);
              else {
                convertedValue = null;
                error = new DornetorException(Errors.ValueNotNumeric) { { "Value", value } };
                return false;
              }
            };

            if (double.IsNaN(return_double) || double.IsInfinity(return_double))
            {
              convertedValue = null;
              error = new DornetorException(Errors.ValueNotNumeric) { { "Value", value } };
              return false;
            }

            convertedValue = return_double;
            error = null;
            return true;

          case Dornetor.Enums.InternalType.Money:
          case Dornetor.Enums.InternalType.DecimalStrict:
          case Dornetor.Enums.InternalType.Percentage:
          case Dornetor.Enums.InternalType.MoneySmall:
            decimal return_decimal;

            if (isSameType)
              return_decimal = (decimal)value;
            else
            {
              if (isString)
              {
                // NumberStyles.Number in the fallback accepts thousands separators but not
                // currency symbols.
                if (!decimal.TryParse(trimmedValue, out return_decimal) && (strictStringParsing ||
                    !decimal.TryParse(trimmedValue.Replace("%", ""), NumberStyles.Number,
                      culture, out return_decimal)))
                  {
                    convertedValue = null;
                    error = new DornetorException(Errors.ValueNotNumeric) { { "Value", value } };
                    return false;
                  }
              }
              else if (value is IConvertible)
                return_decimal = System.Convert.ToDecimal(value);
              else
              {
                convertedValue = null;
                error = new DornetorException(Errors.ValueNotNumeric) { { "Value", value } };
                return false;
              }
            };

            // The whole part may have at most Length minus Scale digits. For money (19,4) the
            // limit is 15 digits. For decimal(5,2), 999.99 passes and 1000 is rejected. The
            // comparison is done in double.
            if (this.Length > 0)
            {
              int wholePartNumbers = this.Length - this.Scale;
              if (Math.Abs(System.Convert.ToDouble(return_decimal)) >= Math.Pow(10, wholePartNumbers))
              {
                convertedValue = null;
                error = new DornetorException(string.Format("Decimal whole number part size exceeds {0} digits.", wholePartNumbers), Errors.ValueNotNumeric) { { "Value", value } };
                return false;
              }
            }

            convertedValue = return_decimal;
            error = null;
            return true;

          case Dornetor.Enums.InternalType.Date:
          case Dornetor.Enums.InternalType.DateTime:
          case Dornetor.Enums.InternalType.DateTimeSmall:
          case Dornetor.Enums.InternalType.DateTime_old:
            DateTime return_datetime;

            if (isSameType)
              return_datetime = (DateTime)value;
            else
            {
              if (isString)
              {
                // This matches a weekday name, a two-digit day, a month name, a year 20xx, a time
                // and a trailing upper-case zone abbreviation. The last group holds the
                // abbreviation, which is cut off before the exact parse because DateTime parsing
                // does not accept such abbreviations in general.
                Regex dateTimeWithTimeZoneRemoval = new Regex("([a-zA-Z]{3,}), (\\d\\d) ([a-zA-Z]{3,}) (20\\d\\d) (\\d\\d:\\d\\d(:\\d\\d)?) ([A-Z]{3,})");
                Match dateTimeWithTimeZoneRemovalMatches = dateTimeWithTimeZoneRemoval.Match(trimmedValue);

                if (!dateTimeWithTimeZoneRemovalMatches.Success ||
                    !System.DateTime.TryParseExact(trimmedValue.Replace(dateTimeWithTimeZoneRemovalMatches.Groups[dateTimeWithTimeZoneRemovalMatches.Groups.Count - 1].Value, string.Empty).Trim(), "ddd, dd MMM yyyy HH:mm", culture, DateTimeStyles.AssumeUniversal, out return_datetime))
                {
                  // Text containing '+' is parsed with its offset. .DateTime then keeps the clock
                  // time as written, dropping the offset rather than converting it.
                  if (trimmedValue.Contains<char>('+'))
                  {
                    DateTimeOffset dateTimeOffset;
                    if (!System.DateTimeOffset.TryParse(trimmedValue, culture, DateTimeStyles.None, out dateTimeOffset))
                    {
                      convertedValue = null;
                      error = new DornetorException(this.Enum == Dornetor.Enums.InternalType.Date ? Errors.ValueNotDate : Errors.ValueNotDateTime) { { "Value", value } };
                      return false;
                    }
                    return_datetime = dateTimeOffset.DateTime;
                  }
                  else if (!System.DateTime.TryParse(trimmedValue, culture, DateTimeStyles.None, out return_datetime))
                  {
                    convertedValue = null;
                    error = new DornetorException(this.Enum == Dornetor.Enums.InternalType.Date ? Errors.ValueNotDate : Errors.ValueNotDateTime) { { "Value", value } };
                    return false;
                  }
                }
              }
              else if (typeof(DateTimeOffset).Equals(valueNetType))
                return_datetime = ((DateTimeOffset)value).DateTime;
              else if (value is IConvertible)
                return_datetime = System.Convert.ToDateTime(value);
              else
              {
                convertedValue = null;
                error = new DornetorException(this.Enum == Dornetor.Enums.InternalType.Date ? Errors.ValueNotDate : Errors.ValueNotDateTime) { { "Value", value } };
                return false;
              }
            }

            // DateTime.MinValue is treated as no value and converts to null with success.
            if (System.DateTime.MinValue.Equals(return_datetime))
            {
              convertedValue = null;
              error = null;
              return true;
            }

            // The date type keeps only the date part, with the time of day set to midnight.
            if (this.Enum == Dornetor.Enums.InternalType.Date)
              return_datetime = return_datetime.Date;

            convertedValue = return_datetime;
            error = null;
            return true;

          case Dornetor.Enums.InternalType.DateTimeOffset:
            if (isSameType)
            {
              convertedValue = (DateTimeOffset)value;
              error = null;
              return true;
            }

            if (isString)
            {
              DateTimeOffset return_datetimeoffset;

              if (System.DateTimeOffset.TryParse(trimmedValue, culture, DateTimeStyles.None, out return_datetimeoffset))
              {
                convertedValue = return_datetimeoffset;
                error = null;
                return true;
              }
              
              convertedValue = null;
              error = new DornetorException(Errors.ValueNotDate) { { "Value", value } };
              return false;
            }

            if (typeof(DateTime).Equals(valueNetType))
            {
              // new DateTimeOffset(DateTime) takes its offset from Kind: zero for Utc, and the
              // local offset for Local and Unspecified.
              convertedValue = new DateTimeOffset((DateTime)value);
              error = null;
              return true;
            }

            if (value is IConvertible)
            {
              convertedValue = new DateTimeOffset(System.Convert.ToDateTime(value));
              error = null;
              return true;
            }

            convertedValue = null;
            error = new DornetorException(Errors.ValueNotDate) { { "Value", value } };
            return false;

          case Dornetor.Enums.InternalType.Time:
            TimeSpan return_time;

            if (isSameType)
              return_time = (TimeSpan)value;
            else
            {
              if (isString)
              {
                // Time text is tried as a TimeSpan first, then as a date-time whose time of day is
                // kept, so a full timestamp gives its clock time.
                if (!TimeSpan.TryParse(trimmedValue, culture, out return_time))
                {
                  if (System.DateTime.TryParse(trimmedValue, culture, DateTimeStyles.None, out DateTime parsedDateTime))
                    return_time = parsedDateTime.TimeOfDay;
                  else if (System.DateTimeOffset.TryParse(trimmedValue, culture, DateTimeStyles.None, out DateTimeOffset parsedDateTimeOffset))
                    return_time = parsedDateTimeOffset.TimeOfDay;
                  else
                  {
                    convertedValue = null;
                    error = new DornetorException(Errors.ValueNotTime) { { "Value", value } };
                    return false;
                  }
                }
              }
              else if (typeof(DateTime).Equals(valueNetType))
                return_time = ((DateTime)value).TimeOfDay;
              else if (typeof(DateTimeOffset).Equals(valueNetType))
                return_time = ((DateTimeOffset)value).TimeOfDay;
              else
              {
                convertedValue = null;
                error = new DornetorException(Errors.ValueNotTime) { { "Value", value } };
                return false;
              }
            };

            if (typeof(TimeSpan).Equals(internalNetType))
            {
              // Time values must lie in [0, 24h). These throws are caught by the DornetorException
              // handler below and return as a failed conversion carrying this message.
              if (return_time < TimeSpan.Zero)
                throw new DornetorException("A time value cannot be lower than zero. Select another data type.", Errors.ValueNotTime);

              if (return_time >= TimeSpan.FromHours(24))
                throw new DornetorException("A time value cannot be greater or equal to 24 hours. Select another data type.", Errors.ValueNotTime);
            }

            convertedValue = return_time;
            error = null;
            return true;

          case Dornetor.Enums.InternalType.Guid:
            if (isSameType)
            {
              convertedValue = value;
              error = null;
              return true;
            }

            if (isString)
            {
              Guid return_guid;

              // Only string input is parsed; other non-Guid values fall through to the error
              // below.
              if (System.Guid.TryParse(trimmedValue, out return_guid))
              {
                convertedValue = return_guid;
                error = null;
                return true;
              }
            }

            convertedValue = null;
            error = new DornetorException(Dornetor.Enums.ErrorCodes.Convert.ToGuid) { { "Value", value } };
            return false;

          case Dornetor.Enums.InternalType.Json:
            // Strings pass through without validation. Any other object is serialized to JSON
            // text.
            convertedValue = (isSameType) ? value : JsonConvert.SerializeObject(value);
            error = null;
            return true;

          case Dornetor.Enums.InternalType.Text:
          case Dornetor.Enums.InternalType.TextSimple:
            // Dictionaries and object lists become JSON. Other enumerables are joined with commas
            // keeping only their string items, so a List<string> of "a" and "b" gives "a,b".
            if (isSameType)
              trimmedValue = ((string)value);
            else if (value is IDictionary<string, object> || value is List<object>)
              trimmedValue = JsonConvert.SerializeObject(value);
            else if (value is IEnumerable)
              trimmedValue = string.Join(",", ((IEnumerable)value).OfType<string>());
            else
              trimmedValue = System.Convert.ToString(value, culture);

            // Longer text is cut to Length without an error: 300 characters into the Text field
            // keep the first 250. Leading and trailing spaces are kept.
            if (this.Length > 0 && trimmedValue.Length > this.Length)
              trimmedValue = trimmedValue.Remove(this.Length);

            convertedValue = trimmedValue;
            error = null;
            return true;
        }

        // Integer targets whose branch did not return end up here, for example with byte arrays,
        // which are not IConvertible. The result type follows the array size, not the target: 8
        // bytes give long, 4 int, 2 short and 1 byte.
        if (value is byte[] && this.IsInteger())
        {
          switch (((byte[])value).Length)
          {
            // Bytes are read most significant first, as in a SQL Server rowversion, and reversed
            // for BitConverter, which reads in machine order (little-endian on common platforms).
            // {0,0,0,0,0,0,1,0} gives 256.
            case 8: convertedValue = BitConverter.ToInt64(((byte[])value).Reverse().ToArray(), 0); break;
            case 4: convertedValue = BitConverter.ToInt32(((byte[])value).Reverse().ToArray(), 0); break;
            case 2: convertedValue = BitConverter.ToInt16(((byte[])value).Reverse().ToArray(), 0); break;
            case 1: convertedValue = ((byte[])value)[0]; break;
            case 0: convertedValue = 0; break;

            default:
              convertedValue = null;
              error = new DornetorException("Cannot convert bytes to integer.", Errors.ValueNotInteger) { { "Value", value } };
              return false;
          }

          error = null;
          return true;
        }

        convertedValue = null;
        error = new DornetorException("Cannot convert the provided value.", Errors.UnableToConvertValue) { { "Value", value }, { "InternalType", this.ToString() }, { "DotNetType", internalNetType } };
        return false;
      }
      catch (DornetorException ex)
      {
        // Errors raised on purpose inside the switch, such as the time range checks, are returned
        // as they are.
        convertedValue = null;
        error = ex;
        return false;
      }
      catch (Exception ex)
      {
        int code;
        // Unexpected exceptions such as overflow, invalid cast or format errors get a code from
        // the target's group. Boolean is tested first and integers before numbers, so the most
        // specific code wins.
        if (this.Enum == Dornetor.Enums.InternalType.Boolean)
          code = Errors.ValueNotBoolean;
        else if (this.IsInteger())
          code = Errors.ValueNotInteger;
        else if (this.IsNumber())
          code = Errors.ValueNotNumeric;
        else if (this.IsDate())
          code = Errors.ValueNotDate;
        else if (this.Enum == Dornetor.Enums.InternalType.Time)
          code = Errors.ValueNotTime;
        else
          code = Errors.UnableToConvertValue;

        convertedValue = null;
        error = new DornetorException(code, ex);
        return false;
      }
    }

    /// <summary>
    /// Converts deprecated internal types to their current equivalents.
    /// </summary>
    /// <param name="internalType">The internal type to update.</param>
    /// <returns>True when the type was converted (updated), otherwise false.</returns>
    public static bool ConvertDeprecated(ref InternalType internalType)
    {
        if (internalType == null)
            return false;

        // Deprecated types are replaced by the shared static instance of their current equivalent,
        // so parameters are not kept: smallmoney becomes money in USD, and single becomes double.
        switch (internalType.Enum)
        {
            case Dornetor.Enums.InternalType.Id:
            case Dornetor.Enums.InternalType.Byte:
            case Dornetor.Enums.InternalType.Int16:
            case Dornetor.Enums.InternalType.Int32:
                internalType = Int64;
                return true;

            case Dornetor.Enums.InternalType.Single:
                internalType = Double;
                return true;

            case Dornetor.Enums.InternalType.MoneySmall:
                internalType = Money;
                return true;

            case Dornetor.Enums.InternalType.DateTime_old:
            case Dornetor.Enums.InternalType.DateTimeSmall:
                internalType = DateTime;
                return true;
        }

        return false;
    }

    /// <summary>
    /// Converts deprecated internal types to their current equivalents.
    /// </summary>
    /// <param name="type">The internal type enum to update.</param>
    /// <returns>True when the type was converted (updated), otherwise false.</returns>
    public static bool ConvertDeprecated(ref string type)
    {
        // A null string returns false and stays unchanged. A converted one is rewritten from the
        // new type's ToString.
        InternalType internalType = InternalType.Parse(type);
        if (ConvertDeprecated(ref internalType))
        {
            type = internalType.ToString();
            return true;
        }

        return false;
    }
    #endregion

    #region Value Parsing
    /// <summary>
    /// Detects and returns the internal type of a provided .NET Type.
    /// </summary>
    /// <param name="type">The .NET type to convert to an internal type.</param>
    /// <returns>The detected internal type.</returns>
    public static InternalType FromDotNet(System.Type type)
    {
        // Matching is on the short type name only, so a type named "Decimal" or "String" in
        // another namespace maps too. Nullable<int>, named "Nullable`1", maps to null, as does a
        // null type.
        switch (type?.Name)
        {
            case nameof(Boolean): return Boolean;
            case nameof(Byte): return new InternalType(Dornetor.Enums.InternalType.Byte);
            case nameof(Int16): return new InternalType(Dornetor.Enums.InternalType.Int16);
            case nameof(Int32): return new InternalType(Dornetor.Enums.InternalType.Int32);
            case nameof(Int64): return Int64;
            case nameof(Single): return new InternalType(Dornetor.Enums.InternalType.Single);
            case nameof(Double): return Double;
            case nameof(Decimal): return Decimal;
            case nameof(DateTime): return DateTime;
            case nameof(DateTimeOffset): return DateTimeOffset;
            case nameof(TimeSpan): return Time;
            case nameof(Guid): return Guid;
            case nameof(String): return Text;
            // BigInteger and Complex have no numeric internal type and are stored as text limited
            // to 250 characters.
            case nameof(System.Numerics.BigInteger): return TextSimple;
            case nameof(System.Numerics.Complex): return TextSimple;
        }

        // This is checked after the name switch because byte[] is named "Byte[]" and matches no
        // case there.
        if (type == typeof(byte[]))
            return new InternalType(Dornetor.Enums.InternalType.SqlServerVarbinary);

        return null;
    }

    /// <summary>
    /// Detects and returns the internal type of a provided .NET Type.
    /// </summary>
    /// <param name="type">The .NET type to convert to an internal type.</param>
    /// <returns>The detected internal type.</returns>
    public static InternalType FromDotNet(string type)
    {
        // Blank names give null. Other names go to Type.GetType, e.g. "System.Int32"; a name that
        // does not resolve there gives null too.
        if (string.IsNullOrWhiteSpace(type))
          return null;

        return FromDotNet(System.Type.GetType(type));
    }

    /// <summary>
    /// Determines the internal type from a .NET JToken type.
    /// </summary>
    /// <param name="jtokenType">The JToken type.</param>
    /// <returns>The detected internal type.</returns>
    public static InternalType FromJTokenType(JTokenType jtokenType)
    {
        switch (jtokenType)
        {
            case JTokenType.Boolean: return Boolean;
            case JTokenType.Integer: return Int64;
            case JTokenType.Float: return Double;

            case JTokenType.String:
            // JSON nulls and byte content become text, as does anything without a more specific
            // mapping.
            case JTokenType.Null:
            case JTokenType.Bytes:
              return Text;

            // JSON dates map to DateTimeOffset so an offset in the source is not lost.
            case JTokenType.Date: return DateTimeOffset;
            case JTokenType.Guid: return Guid;
            case JTokenType.Uri: return Text;
            case JTokenType.TimeSpan: return Time;

            default:
                return Text;
        }

    }


    /// <summary>
    /// Converts the internal type enum to a .NET type.
    /// </summary>
    /// <param name="internalTypeEnum">The internal type enum to convert.</param>
    /// <returns>The equivalent .NET type</returns>
    public static System.Type ToDotNet(string internalTypeEnum)
    {
        if (internalTypeEnum == null)
            return null;

        switch (internalTypeEnum)
        {
            case Dornetor.Enums.InternalType.Boolean: return typeof(bool);
            case Dornetor.Enums.InternalType.Byte: return typeof(byte);
            case Dornetor.Enums.InternalType.Int16: return typeof(short);
            case Dornetor.Enums.InternalType.Int32: return typeof(int);

            case Dornetor.Enums.InternalType.Id:
            case Dornetor.Enums.InternalType.Int64:
            case Dornetor.Enums.InternalType.Duration:
              return typeof(long);

            case Dornetor.Enums.InternalType.Single: return typeof(float);
            case Dornetor.Enums.InternalType.Double: return typeof(double);

            case Dornetor.Enums.InternalType.Percentage:
            case Dornetor.Enums.InternalType.DecimalStrict:
            case Dornetor.Enums.InternalType.MoneySmall:
            case Dornetor.Enums.InternalType.Money:
              return typeof(decimal);

            case Dornetor.Enums.InternalType.Date:
            case Dornetor.Enums.InternalType.DateTime:
            case Dornetor.Enums.InternalType.DateTime_old:
            case Dornetor.Enums.InternalType.DateTimeSmall:
              return typeof(DateTime);

            case Dornetor.Enums.InternalType.DateTimeOffset: return typeof(DateTimeOffset);
            case Dornetor.Enums.InternalType.Time: return typeof(TimeSpan);
            case Dornetor.Enums.InternalType.Guid: return typeof(Guid);

            case Dornetor.Enums.InternalType.Binary:
            case Dornetor.Enums.InternalType.SqlServerVarbinary:
              return typeof(byte[]);

            case Dornetor.Enums.InternalType.Text:
            case Dornetor.Enums.InternalType.Json:
            case Dornetor.Enums.InternalType.TextSimple:
              return typeof(string);
        }

        // Unknown enums throw here, whereas FromDotNet returns null for unknown types.
        throw new DornetorException(Errors.UnknownInternalDataType) { { "Type", internalTypeEnum } };
    }

    /// <summary>
    /// Converts an internal type to a .NET type.
    /// </summary>
    /// <param name="internalType">The internal type to convert.</param>
    /// <returns>The equivalent .NET type or null</returns>
    public static System.Type ToDotNet(InternalType internalType)
    {
      // A null type gives null instead of throwing.
      return internalType?.ToDotNet();
    }

    /// <summary>
    /// Converts the current internal type to a .NET type.
    /// </summary>
    /// <returns>The equivalent .NET type</returns>
    public System.Type ToDotNet()
    {
        return ToDotNet(this.Enum);
    }

    /// <summary>
    /// Detects and returns the internal type of a provided SQL Server type with parameters.
    /// </summary>
    /// <param name="sqlType">The SQL Server type.</param>
    /// <param name="parameters">The parameters that may be used to determine the internal type.</param>
    /// <returns>The detected internal type.</returns>
    public static InternalType FromSql(string sqlType, params object[] parameters)
    {
      // Same name-and-parameters pattern as the constructor: "decimal(18,2)" yields "decimal" with
      // the parameters "18" and "2".
      Match m = InternalType.REGEX.Match(sqlType);
      if (m.Success == false)
        throw new DornetorException("Invalid SQL type.") { { "SqlType", sqlType } };

      string innerType = m.Groups[1].Value.ToLower();

      if (parameters != null && parameters.Length == 0)
      {
        if (m.Groups[3].Success)
        {
          parameters = m.Groups[3].Value?.Split(',');
        }
      }

      string internalType = null;
      switch (innerType)
      {
        case Dornetor.Enums.SqlServerType.Bit:
        case Dornetor.Enums.SqlServerType.Boolean:
          internalType = Dornetor.Enums.InternalType.Boolean;
          break;

        case Dornetor.Enums.SqlServerType.Tinyint:
          internalType = Dornetor.Enums.InternalType.Byte;
          break;

        case Dornetor.Enums.SqlServerType.Smallint:
          internalType = Dornetor.Enums.InternalType.Int16;
          break;

        case Dornetor.Enums.SqlServerType.Int:
          internalType = Dornetor.Enums.InternalType.Int32;
          break;

        case Dornetor.Enums.SqlServerType.Integer:
        case Dornetor.Enums.SqlServerType.Bigint:
          internalType = Dornetor.Enums.InternalType.Int64;
          break;

        case Dornetor.Enums.SqlServerType.Decimal:
        case Dornetor.Enums.SqlServerType.Numeric:
          internalType = Dornetor.Enums.InternalType.DecimalStrict;
          break;

        case Dornetor.Enums.SqlServerType.Smallmoney:
        case Dornetor.Enums.SqlServerType.Smallcurrency:
          internalType = Dornetor.Enums.InternalType.MoneySmall;
          break;

        case Dornetor.Enums.SqlServerType.Currency:
        case Dornetor.Enums.SqlServerType.Money:
          internalType = Dornetor.Enums.InternalType.Money;
          break;

        case Dornetor.Enums.SqlServerType.Float:
          internalType = Dornetor.Enums.InternalType.Double;
          break;

        case Dornetor.Enums.SqlServerType.Real:
          internalType = Dornetor.Enums.InternalType.Single;
          break;

        case Dornetor.Enums.SqlServerType.Time:
          internalType = Dornetor.Enums.InternalType.Time;
          break;

        case Dornetor.Enums.SqlServerType.Date:
          internalType = Dornetor.Enums.InternalType.Date;
          break;

        case Dornetor.Enums.SqlServerType.Datetime2:
          internalType = Dornetor.Enums.InternalType.DateTime;
          break;

        case Dornetor.Enums.SqlServerType.DateTime:
          // Legacy datetime and smalldatetime keep their own deprecated enums, so ToSql maps them
          // back to the same SQL Server types.
          internalType = Dornetor.Enums.InternalType.DateTime_old;
          break;

        case Dornetor.Enums.SqlServerType.SmallDateTime:
          internalType = Dornetor.Enums.InternalType.DateTimeSmall;
          break;

        case Dornetor.Enums.SqlServerType.DateTimeOffset:
          internalType = Dornetor.Enums.InternalType.DateTimeOffset;
          break;

        case Dornetor.Enums.SqlServerType.Varchar:
        case Dornetor.Enums.SqlServerType.Text:
        case Dornetor.Enums.SqlServerType.Char:
          internalType = Dornetor.Enums.InternalType.TextSimple;
          break;

        case Dornetor.Enums.SqlServerType.Xml:
        case Dornetor.Enums.SqlServerType.Nvarchar:
        case Dornetor.Enums.SqlServerType.Nchar:
        case Dornetor.Enums.SqlServerType.Ntext:
          internalType = Dornetor.Enums.InternalType.Text;
          break;

        case Dornetor.Enums.SqlServerType.Uniqueidentifier:
          internalType = Dornetor.Enums.InternalType.Guid;
          break;

        case Dornetor.Enums.SqlServerType.Timestamp:
        case Dornetor.Enums.SqlServerType.Rowversion:
          // Timestamp and rowversion are 8-byte row versions read as Int64. TryConvertValue turns
          // such byte arrays into a long.
          internalType = Dornetor.Enums.InternalType.Int64;
          break;

        case Dornetor.Enums.SqlServerType.Binary:
          internalType = Dornetor.Enums.InternalType.Binary;
          break;

        case Dornetor.Enums.SqlServerType.Varbinary:
          internalType = Dornetor.Enums.InternalType.SqlServerVarbinary;
          break;

        default:
          // Unknown SQL type names become text. Without a parameter the length is 0, meaning
          // unlimited.
          internalType = Dornetor.Enums.InternalType.Text;
          break;
      }

      // The constructor applies the length rules, so "varchar(max)" gives unlimited TextSimple and
      // "nvarchar(5000)" is also stored as unlimited.
      return new InternalType(internalType, parameters);
    }


    /// <summary>
    /// Converts the current internal type to an SQL Server type.
    /// </summary>
    /// <returns>An SQL Server type.</returns>
    public string ToSql()
    {
      switch (this.Enum)
      {
        case Dornetor.Enums.InternalType.Boolean: return "bit";
        case Dornetor.Enums.InternalType.Byte: return "tinyint";
        case Dornetor.Enums.InternalType.Int16: return "smallint";
        case Dornetor.Enums.InternalType.Int32: return "int";
        case Dornetor.Enums.InternalType.Id:
        case Dornetor.Enums.InternalType.Int64:
        case Dornetor.Enums.InternalType.Duration:
          return "bigint";

        case Dornetor.Enums.InternalType.Single: return "real";
        case Dornetor.Enums.InternalType.Double: return "float";
        case Dornetor.Enums.InternalType.Percentage:
        case Dornetor.Enums.InternalType.DecimalStrict:
          // Precision and scale come straight from the fields, which the constructor keeps at most
          // 28 and within 0..Length.
          return string.Format("decimal({0},{1})", this.Length, this.Scale);
        // The currency has no SQL Server representation.
        case Dornetor.Enums.InternalType.Money: return "money";
        case Dornetor.Enums.InternalType.MoneySmall: return "smallmoney";
        case Dornetor.Enums.InternalType.Date: return "date";
        case Dornetor.Enums.InternalType.DateTime: return "datetime2";
        case Dornetor.Enums.InternalType.DateTime_old: return "datetime";
        case Dornetor.Enums.InternalType.DateTimeSmall: return "smalldatetime";
        case Dornetor.Enums.InternalType.DateTimeOffset: return "datetimeoffset";
        case Dornetor.Enums.InternalType.Time: return "time";
        case Dornetor.Enums.InternalType.Guid: return "uniqueidentifier";
        case Dornetor.Enums.InternalType.Binary: return string.Format("binary({0})", this.Length);
        // JSON is stored as unlimited nvarchar.
        case Dornetor.Enums.InternalType.Json: return "nvarchar(max)";

        case Dornetor.Enums.InternalType.SqlServerVarbinary:
          // 8000 is the largest explicit varbinary or varchar size. A length of 0 or anything
          // larger maps to max.
          return (this.Length > 0 && this.Length <= 8000) ?
            string.Format("varbinary({0})", this.Length) : "varbinary(max)";

        case Dornetor.Enums.InternalType.TextSimple:
          return (this.Length > 0 && this.Length <= 8000) ?
            string.Format("varchar({0})", this.Length) : "varchar(max)";

        case Dornetor.Enums.InternalType.Text:
          // nvarchar uses 4000 as its explicit limit because each character takes two bytes.
          return (this.Length > 0 && this.Length <= 4000) ?
            string.Format("nvarchar({0})", this.Length) : "nvarchar(max)";
      }

      throw new DornetorException(Errors.UnknownInternalDataType) { { "Type", this.Enum } };
    }


    /// <summary>
    /// Converts the current internal type to a Databricks type.
    /// </summary>
    /// <returns>A Databricks type.</returns>
    public string ToDatabricks()
    {
      switch (this.Enum)
      {
        case Dornetor.Enums.InternalType.Boolean: return "boolean";
        case Dornetor.Enums.InternalType.Byte: return "tinyint";
        case Dornetor.Enums.InternalType.Int16: return "smallint";
        case Dornetor.Enums.InternalType.Int32: return "int";
        case Dornetor.Enums.InternalType.Id:
        case Dornetor.Enums.InternalType.Int64:
        case Dornetor.Enums.InternalType.Duration:
          return "bigint";

        case Dornetor.Enums.InternalType.Single: return "real";
        case Dornetor.Enums.InternalType.Double: return "float";
        case Dornetor.Enums.InternalType.Percentage:
        case Dornetor.Enums.InternalType.DecimalStrict:
          return $"decimal({this.Length},{this.Scale})";
        case Dornetor.Enums.InternalType.Money:
        case Dornetor.Enums.InternalType.MoneySmall:
          // Money maps to decimal with the stored length but a scale of 2, so money gives
          // decimal(19, 2).
          return $"decimal({this.Length}, 2)";

        case Dornetor.Enums.InternalType.Date: return "date";
        case Dornetor.Enums.InternalType.Time:
        case Dornetor.Enums.InternalType.DateTime:
        case Dornetor.Enums.InternalType.DateTime_old:
        case Dornetor.Enums.InternalType.DateTimeSmall:
        case Dornetor.Enums.InternalType.DateTimeOffset:
          // Time and all date-time kinds map to timestamp.
          return "timestamp";

        case Dornetor.Enums.InternalType.Guid: return "string";
        case Dornetor.Enums.InternalType.Binary: return "binary";
        case Dornetor.Enums.InternalType.Json: return "string";

        case Dornetor.Enums.InternalType.SqlServerVarbinary:
          return (this.Length > 0 && this.Length <= 8000) ?
            $"varchar({this.Length})" : "string";

        case Dornetor.Enums.InternalType.TextSimple:
          return (this.Length > 0 && this.Length <= 8000) ?
            $"varchar({this.Length})" : "string";

        case Dornetor.Enums.InternalType.Text:
          return (this.Length > 0 && this.Length <= 4000) ?
            $"varchar({this.Length})" : "string";
      }

      throw new DornetorException(Errors.UnknownInternalDataType) { { "Type", this.Enum } };
    }


    /// <summary>
    /// Converts the current internal type to a MySQL type.
    /// </summary>
    /// <returns>A MySQL type.</returns>
    public string ToMySql()
    {
      switch (this.Enum)
      {
        // tinyint(1) is the usual MySQL boolean column.
        case Dornetor.Enums.InternalType.Boolean: return "tinyint(1)";
        case Dornetor.Enums.InternalType.Byte: return "tinyint";
        case Dornetor.Enums.InternalType.Int16: return "smallint";
        case Dornetor.Enums.InternalType.Int32: return "int";
        case Dornetor.Enums.InternalType.Id:
        case Dornetor.Enums.InternalType.Int64:
        case Dornetor.Enums.InternalType.Duration:
          return "bigint";

        case Dornetor.Enums.InternalType.Single:
        case Dornetor.Enums.InternalType.Double:
          return "float";

        case Dornetor.Enums.InternalType.Percentage:
        case Dornetor.Enums.InternalType.DecimalStrict:
        case Dornetor.Enums.InternalType.Money:
        case Dornetor.Enums.InternalType.MoneySmall:
          return $"decimal({this.Length},{this.Scale})";

        case Dornetor.Enums.InternalType.Date: return "date";
        case Dornetor.Enums.InternalType.Time:
          return "time";

        case Dornetor.Enums.InternalType.DateTime:
        case Dornetor.Enums.InternalType.DateTime_old:
        case Dornetor.Enums.InternalType.DateTimeSmall:
        case Dornetor.Enums.InternalType.DateTimeOffset:
          return "datetime";

        case Dornetor.Enums.InternalType.Guid: return "varchar(36)";
        case Dornetor.Enums.InternalType.Binary: return $"binary({this.Length})";
        case Dornetor.Enums.InternalType.Json: return "json";

        case Dornetor.Enums.InternalType.SqlServerVarbinary:
          return (this.Length > 0 && this.Length <= 8000) ?
            $"varbinary({this.Length})" : "blob";

        case Dornetor.Enums.InternalType.TextSimple:
          return (this.Length > 0 && this.Length <= 8000) ?
            $"varchar({this.Length})" : "text";

        // Text maps to text whatever its length.
        case Dornetor.Enums.InternalType.Text: return "text";
      }

      throw new DornetorException(Errors.UnknownInternalDataType) { { "Type", this.Enum } };
    }


    /// <summary>
    /// Converts the current internal type to an Oracle type.
    /// </summary>
    /// <returns>An Oracle type.</returns>
    public string ToOracle()
    {
      switch (this.Enum)
      {
        // Integer widths use enough digits for their range: 3 for 255, 5 for 32767, 10 for int32
        // and 19 for int64. Booleans use number(1).
        case Dornetor.Enums.InternalType.Boolean: return "number(1)";
        case Dornetor.Enums.InternalType.Byte: return "number(3)";
        case Dornetor.Enums.InternalType.Int16: return "number(5)";
        case Dornetor.Enums.InternalType.Int32: return "number(10)";
        case Dornetor.Enums.InternalType.Id:
        case Dornetor.Enums.InternalType.Int64:
        case Dornetor.Enums.InternalType.Duration:
          return "number(19)";

        case Dornetor.Enums.InternalType.Single: return "binary_float";
        case Dornetor.Enums.InternalType.Double: return "binary_double";
        case Dornetor.Enums.InternalType.Percentage:
        case Dornetor.Enums.InternalType.DecimalStrict:
          return $"number({this.Length},{this.Scale})";
        case Dornetor.Enums.InternalType.MoneySmall: return "number(10,4)";
        case Dornetor.Enums.InternalType.Money: return "number(19,4)";

        case Dornetor.Enums.InternalType.Date: return "date";
        case Dornetor.Enums.InternalType.DateTimeOffset:
          return "timestamp(7) with time zone";

        case Dornetor.Enums.InternalType.DateTime:
        case Dornetor.Enums.InternalType.DateTime_old:
        case Dornetor.Enums.InternalType.DateTimeSmall:
          return "timestamp(3)";

        // Time of day maps to a day-to-second interval.
        case Dornetor.Enums.InternalType.Time: return "interval day to second";
        case Dornetor.Enums.InternalType.Binary: return "raw";
        case Dornetor.Enums.InternalType.Guid: return "char(36)";
        case Dornetor.Enums.InternalType.SqlServerVarbinary: return "raw";

        case Dornetor.Enums.InternalType.TextSimple:
          // 4000 is the explicit limit used here. Larger or unlimited text maps to CLOB, or NCLOB
          // for Unicode.
          return (this.Length > 0 && this.Length <= 4000) ?
            $"varchar2({this.Length})" : "clob";

        case Dornetor.Enums.InternalType.Text:
        case Dornetor.Enums.InternalType.Json:
          return (this.Length > 0 && this.Length <= 4000) ?
            $"nvarchar2({this.Length})" : "nclob";
      }

      throw new DornetorException(Errors.UnknownInternalDataType) { { "Type", this.Enum } };
    }


    /// <summary>
    /// Regular Expression used to determine a Postgresql type.
    /// </summary>
    public static Regex POSTGRES_REGEX = new Regex("^(\\w+(\\s\\w+)?) ?(\\((.+)\\))?( with(out)? time zone)?$");

    /// <summary>
    /// Detects and returns the internal type of a provided Postgresql type with parameters.
    /// </summary>
    /// <param name="postgresType">The Postgresql server type.</param>
    /// <param name="parameters">The parameters that may be used to determine the internal type.</param>
    /// <returns>The detected internal type.</returns>
    public static InternalType FromPostgres(string postgresType, params object[] parameters)
    {
      // Group 1 holds one or two words, such as "double precision". Group 4 holds the parameters
      // inside group 3's parentheses, group 5 a time zone suffix and group 6 the "out" of
      // "without". "timestamp(3) with time zone" gives "timestamp", "3" and a group 5 match.
      Match m = InternalType.POSTGRES_REGEX.Match(postgresType);
      if (m.Success == false)
        throw new DornetorException("Invalid Postgres type.") { { "PostgresType", postgresType } };

      string innerType = m.Groups[1].Value.ToLower();

      if (parameters != null && parameters.Length == 0)
      {
        if (m.Groups[3].Success)
        {
          // Parameters come from group 4, the text inside the parentheses.
          parameters = m.Groups[4].Value?.Split(',');
        }
      }

      string internalType = null;
      switch (innerType)
      {
        case Dornetor.Enums.PostgresType.Boolean:
          internalType = Dornetor.Enums.InternalType.Boolean;
          break;

        case Dornetor.Enums.PostgresType.Smallint:
        case Dornetor.Enums.PostgresType.Smallserial:
          internalType = Dornetor.Enums.InternalType.Int16;
          break;

        case Dornetor.Enums.PostgresType.Integer:
        case Dornetor.Enums.PostgresType.Serial:
          internalType = Dornetor.Enums.InternalType.Int32;
          break;

        case Dornetor.Enums.PostgresType.Bigint:
        case Dornetor.Enums.PostgresType.Bigserial:
          internalType = Dornetor.Enums.InternalType.Int64;
          break;

        case Dornetor.Enums.PostgresType.Decimal:
        case Dornetor.Enums.PostgresType.Numeric:
          internalType = Dornetor.Enums.InternalType.DecimalStrict;
          break;

        case Dornetor.Enums.PostgresType.Real:
          internalType = Dornetor.Enums.InternalType.Single;
          break;

        case Dornetor.Enums.PostgresType.DoublePrecision:
          internalType = Dornetor.Enums.InternalType.Double;
          break;

        case Dornetor.Enums.PostgresType.Money:
          internalType = Dornetor.Enums.InternalType.Money;
          break;

        case Dornetor.Enums.PostgresType.Varchar:
        case Dornetor.Enums.PostgresType.Bpchar:
        case Dornetor.Enums.PostgresType.Character:
        case Dornetor.Enums.PostgresType.Char:
        case Dornetor.Enums.PostgresType.Text:
        case Dornetor.Enums.PostgresType.CharacterVarying:
          // All character types become Unicode text, and a length from the name applies, so
          // varchar(100) gives text(100).
          internalType = Dornetor.Enums.InternalType.Text;
          break;

        case Dornetor.Enums.PostgresType.Date:
          internalType = Dornetor.Enums.InternalType.Date;
          break;

        case Dornetor.Enums.PostgresType.Time:
          internalType = Dornetor.Enums.InternalType.Time;
          break;

        case Dornetor.Enums.PostgresType.Timestamp:
          // Only "with time zone" gives DateTimeOffset. "without time zone" or no suffix gives
          // DateTime.
          if (m.Groups[5].Success && !m.Groups[6].Success)
            internalType = Dornetor.Enums.InternalType.DateTimeOffset;
          else
            internalType = Dornetor.Enums.InternalType.DateTime;
          break;

        case Dornetor.Enums.PostgresType.Interval:
          internalType = Dornetor.Enums.InternalType.Duration;
          // Intervals become durations in microseconds, replacing any parameters taken from the
          // name.
          parameters = new object[] { "microseconds" };
          break;

        case Dornetor.Enums.PostgresType.Uuid:
          internalType = Dornetor.Enums.InternalType.Guid;
          break;

        case Dornetor.Enums.PostgresType.Bytea:
          internalType = Dornetor.Enums.InternalType.Binary;
          break;

        case Dornetor.Enums.PostgresType.Json:
          internalType = Dornetor.Enums.InternalType.Json;
          break;

        default:
          internalType = Dornetor.Enums.InternalType.Text;
          break;
      }

      return new InternalType(internalType, parameters);
    }


    /// <summary>
    /// Converts the current internal type to a Postgresql server type.
    /// </summary>
    /// <returns>A Postgresql server type.</returns>
    public string ToPostgres()
    {
      switch (this.Enum)
      {
        case Dornetor.Enums.InternalType.Boolean: return "boolean";
        // Postgres has no one-byte integer, so byte maps to smallint.
        case Dornetor.Enums.InternalType.Byte:
        case Dornetor.Enums.InternalType.Int16:
          return "smallint";
        case Dornetor.Enums.InternalType.Int32: return "int";
        case Dornetor.Enums.InternalType.Id:
        case Dornetor.Enums.InternalType.Int64:
        case Dornetor.Enums.InternalType.Duration:
          return "bigint";

        case Dornetor.Enums.InternalType.Single: return "real";
        case Dornetor.Enums.InternalType.Double: return "float";
        case Dornetor.Enums.InternalType.Percentage:
        case Dornetor.Enums.InternalType.DecimalStrict:
          return $"decimal({this.Length},{this.Scale})";
        case Dornetor.Enums.InternalType.Money:
        case Dornetor.Enums.InternalType.MoneySmall:
          // Both money kinds map to money, and the currency is not kept.
          return "money";

        case Dornetor.Enums.InternalType.Date: return "date";
        case Dornetor.Enums.InternalType.DateTime: return "timestamp(3)";
        case Dornetor.Enums.InternalType.DateTime_old: return "timestamp(3)";
        // Small date-times keep whole seconds only.
        case Dornetor.Enums.InternalType.DateTimeSmall: return "timestamp(0)";
        case Dornetor.Enums.InternalType.DateTimeOffset:
          return "timestamp(7) with time zone";

        case Dornetor.Enums.InternalType.Time: return "time";
        case Dornetor.Enums.InternalType.Guid: return "uuid";
        case Dornetor.Enums.InternalType.Binary: return "bytea";
        case Dornetor.Enums.InternalType.Json: return "json";
        case Dornetor.Enums.InternalType.SqlServerVarbinary: return "bytea";

        case Dornetor.Enums.InternalType.TextSimple:
          return (this.Length > 0 && this.Length <= 8000) ?
            $"varchar({this.Length})" : "text";

        case Dornetor.Enums.InternalType.Text:
          return (this.Length > 0 && this.Length <= 4000) ?
            $"varchar({this.Length})" : "text";
      }

      throw new DornetorException(Errors.UnknownInternalDataType) { { "Type", this.Enum } };
    }

    /// <summary>
    /// Converts the current internal type to a Snowflake server type.
    /// </summary>
    /// <returns>A Snowflake server type.</returns>
    public string ToSnowflake()
    {
      switch (this.Enum)
      {
        case Dornetor.Enums.InternalType.Boolean: return "boolean";
        case Dornetor.Enums.InternalType.Byte:
        case Dornetor.Enums.InternalType.Int16:
        case Dornetor.Enums.InternalType.Int32:
        case Dornetor.Enums.InternalType.Int64:      
        case Dornetor.Enums.InternalType.Money:
        case Dornetor.Enums.InternalType.Duration:  
        case Dornetor.Enums.InternalType.Id:
        case Dornetor.Enums.InternalType.MoneySmall:
        case Dornetor.Enums.InternalType.Percentage:
        case Dornetor.Enums.InternalType.DecimalStrict:
            // Integer, decimal and money kinds all map to number without precision or scale.
            return "number";

        case Dornetor.Enums.InternalType.Single:
        case Dornetor.Enums.InternalType.Double:
            return "float";
        
        case Dornetor.Enums.InternalType.Date: return "date";
        case Dornetor.Enums.InternalType.DateTime:
            return "timestamp_ntz";

        case Dornetor.Enums.InternalType.DateTimeSmall:
        case Dornetor.Enums.InternalType.DateTime_old:
            return "datetime";

        case Dornetor.Enums.InternalType.DateTimeOffset:
            // DateTimeOffset maps to timestamp_ltz, and plain DateTime above to timestamp_ntz.
            return "timestamp_ltz";

        case Dornetor.Enums.InternalType.Time: return "time";
        case Dornetor.Enums.InternalType.Guid: return "varchar(36)";
        case Dornetor.Enums.InternalType.Binary: 
        case Dornetor.Enums.InternalType.SqlServerVarbinary:
          return (this.Length > 0 && this.Length <= 8000) ?
              $"binary({this.Length})" : $"binary(max)";

        case Dornetor.Enums.InternalType.TextSimple:
        case Dornetor.Enums.InternalType.Text:
        case Dornetor.Enums.InternalType.Json:   
            return (this.Length > 0 && this.Length <= 8000) ?
                $"varchar({this.Length})" : $"varchar";
      }

      throw new DornetorException(Errors.UnknownInternalDataType) { { "Type", this.Enum } };
    }

    /// <summary>
    /// Updates a .NET Data Column with the current internal type.
    /// </summary>
    /// <param name="dataColumn">The .NET Data Column object to update.</param>
    public void UpdateDataColumn(DataColumn dataColumn)
    {
      if (dataColumn == null)
        throw new ArgumentNullException("dataColumn");

      // The data type is set first so the MaxLength branch below sees the new type. DataColumn
      // throws if DataType changes once the column holds data.
      dataColumn.DataType = this.ToDotNet();
      // The instance is kept in ExtendedProperties so FromDataColumn can recover the length,
      // scale, currency and unit that the .NET type alone loses.
      dataColumn.ExtendedProperties["InternalType"] = this;

      // -1 is DataColumn's value for no length limit. Unlimited text (Length 0) also gets -1.
      if (dataColumn.DataType == typeof(string) && this.Length > 0)
        dataColumn.MaxLength = this.Length;
      else
        dataColumn.MaxLength = -1;
    }

    /// <summary>
    /// Determines the Dornetor internal type from the .NET data column that was used when creating
    /// the data source (uses extended properties to detect the internal type, or the .NET data type
    /// when not able to detect).
    /// </summary>
    /// <param name="dataColumn">The .NET data column from which to detect the internal type.</param>
    /// <returns>An internal type.</returns>
    public static InternalType FromDataColumn(DataColumn dataColumn)
    {
      if (dataColumn == null)
        throw new ArgumentNullException("dataColumn");

      // A stored instance wins. The as cast gives null when the property is missing or holds
      // another type.
      InternalType internalType = dataColumn.ExtendedProperties["InternalType"] as InternalType;
      if (internalType == null) 
      {
        // This falls back to the .NET type: a string column with MaxLength 100 becomes text(100),
        // and -1 becomes unlimited text. Unmapped types give null, and only string columns call
        // WithLength.
        internalType = FromDotNet(dataColumn.DataType);
        
        if (dataColumn.DataType == typeof(string))
          internalType = internalType.WithLength(dataColumn.MaxLength);
      }

      return internalType;
    }
    #endregion

    #region Advanced value parsing
    /// <summary>
    /// Detects an internal type from an object. The advancedNumberParsing is useful to detect
    /// additional types such as money or percentage.
    /// </summary>
    /// <param name="value">The object from which to detect the type.</param>
    /// <param name="culture">Culture info used for formatting.</param>
    /// <param name="ignoreDate">Avoids detecting dates from input values.</param>
    /// <param name="advancedNumberParsing">Detects numbers with dollar and percentage signs (money).</param>
    /// <returns>The internal type of the provided object.</returns>
    public static InternalType DetectFromValue(object value, CultureInfo culture = null,
      bool ignoreDate = false, bool advancedNumberParsing = true)
    {
      if (value == null || value == DBNull.Value)
        return null;

      // Non-string values are typed from their .NET type and may give null for unmapped types.
      if (!(value is string))
        return FromDotNet(value.GetType());

      string str = (string)value;
      if (string.IsNullOrWhiteSpace(str))
        return null;

      if (string.Empty.Equals(str))
        return null;

      if (culture == null)
        culture = Constants.DefaultCulture;

      // Strings with a leading zero are not treated as numbers unless they are one character long
      // or contain the decimal separator. So codes like "0042" are kept away from number
      // detection, while "0" and "0.5" are numbers.
      if (str.Length == 1 || !str.StartsWith("0") || str.Contains(culture.NumberFormat.NumberDecimalSeparator))
      {
        long whole_long;
        // Integers are tried first, so "42" becomes Int64 and not Decimal.
        if (long.TryParse(str, NumberStyles.Integer, culture, out whole_long))
          return Int64;

        if (advancedNumberParsing)
        {
          decimal whole_decimal;
          // Currency style accepts the culture's currency symbol, thousands separators and
          // parentheses for negatives, and "%" is removed first. "$1,234.50" in en-US and "15%"
          // both give Decimal.
          if (decimal.TryParse(str.Replace("%", ""), NumberStyles.Currency, culture, out whole_decimal))
            return Decimal;

          double whole_double;
          // Double catches what decimal refused, such as exponent notation like "1e5" (not allowed
          // by the currency style) or values beyond decimal's range.
          if (double.TryParse(str.Replace("%", ""), NumberStyles.Any, culture, out whole_double))
            return Double;
        }
        else
        {
          decimal whole_decimal;
          // Without advanced parsing, "%" and currency symbols are not accepted, so "15%" is not
          // detected as a number.
          if (decimal.TryParse(str, NumberStyles.Float, culture, out whole_decimal))
            return Decimal;

          double whole_double;
          if (double.TryParse(str, NumberStyles.Float, culture, out whole_double))
            return Double;
        }
      }

      if (!ignoreDate)
      {
        TimeSpan parsedTimeSpan;
        // TimeSpan is tried before DateTime, so "10:30" becomes Time and not a date-time.
        if (TimeSpan.TryParse(str, culture, out parsedTimeSpan))
          return InternalType.Time;

        DateTime parsedDate;
        if (System.DateTime.TryParse(str, culture, DateTimeStyles.None, out parsedDate))
        {
          try
          {
            // A value whose ToOADate lies between 0 and 2 is within the first two days of the OLE
            // Automation epoch and is taken as a bare time of day. ToOADate throws
            // OverflowException for dates it cannot represent, which only skips this test.
            if (parsedDate.ToOADate() >= 0 && parsedDate.ToOADate() <= 2)
              return Time;
          }
          catch (OverflowException) { }

          // Midnight counts as a plain date, so a date-time at exactly 00:00 is detected as Date.
          if (parsedDate.TimeOfDay == TimeSpan.Zero)
            return Date;

          // Kind is Local or Utc only when the text held a zone or offset, so such values become
          // DateTimeOffset.
          switch (parsedDate.Kind)
          {
            case DateTimeKind.Local:
            case DateTimeKind.Utc:
              return DateTimeOffset;

            default:
              return DateTime;
          }
        }

        // This is a last chance for text that DateTimeOffset accepts but DateTime rejected.
        if (System.DateTimeOffset.TryParse(str, culture, DateTimeStyles.None, out DateTimeOffset parsedDateTimeOffset))
          return DateTimeOffset;
      }

      // Only text wrapped in braces or brackets is tried as JSON. A deserialization failure falls
      // through to text detection.
      if (str.StartsWith("{") && str.EndsWith("}") || str.StartsWith("[") && str.EndsWith("]"))
        try
        {
          JsonConvert.DeserializeObject(str);
          return Json;
        }
        catch (Exception) { }

      // Anything longer than 250 characters gives unlimited Unicode text, even when it is plain
      // ASCII.
      if (str.Length > InternalType.Text.Length)
        return InternalType.TextMax;

      // Any character with code 256 or more needs Unicode text (nvarchar in SQL Server). Otherwise
      // the result is TextSimple (varchar) of 250 characters.
      if (str.Any(c => c >= 256))
        return InternalType.Text;

      return InternalType.TextSimple;
    }

    /// <summary>
    /// Detects the highest common internal type from several values.
    /// <example>Detect highest common type from values in excel cells, csv fields etc.</example>
    /// </summary>
    /// <param name="values">The values from which to detect the greatest internal type required to
    /// represent types but also potential numbers or date using different formats.</param>
    /// <param name="cultureCode">Not used; values are parsed with the default culture.</param>
    /// <param name="ignoreDate">Not used; dates are always detected.</param>
    /// <returns>The internal type of the provided values.</returns>
    public static InternalType DetectFromValues(IEnumerable<object> values, string cultureCode = null, bool ignoreDate = false)
    {
      InternalType highestCommon = null;
      // Values are folded one by one, and null values leave the result unchanged, so an empty or
      // all-null input returns null. The culture passed is null, so the default culture applies.
      foreach (object v in values)
        highestCommon = InternalType.GetCommon(highestCommon, v, null);

      return highestCommon;
    }

    /// <summary>
    /// Returns the common internal type that can be used to store both internal types at the same time.
    /// </summary>
    /// <param name="a">The first internal type.</param>
    /// <param name="b">The second internal type.</param>
    /// <returns>The common internal type to store both internal type at the same time.</returns>
    public static InternalType GetCommon(InternalType a, InternalType b)
    {
      // This uses Equals, so types with the same enum, length, scale, currency and unit return a.
      // Two nulls return null.
      if (a == b)
        return a;

      if (a == null)
        return b;

      if (b == null)
        return a;

      if (a.IsText())
      {
        // Mixing the two text kinds keeps the Unicode one. If either side is unlimited the result
        // is unlimited; otherwise the longer length wins, so text(100) with textsimple(300) gives
        // text(300).
        if (b.Enum == Dornetor.Enums.InternalType.Text || b.Enum == Dornetor.Enums.InternalType.TextSimple)
        {
          InternalType internalType = (a.Enum == Dornetor.Enums.InternalType.Text) ? a : b;

          return (a.Length <= 0 || b.Length <= 0) ?
            internalType.WithLength(-1) :
            internalType.WithLength(Math.Max(a.Length, b.Length));
        }

        // When b is any other kind, a is returned unchanged.
        return a;
      }

      // A text b absorbs any non-text a and keeps its own length.
      if (b.IsText())
        return b;

      // The position in Enums.InternalType.Numbers decides and the later entry wins, so that
      // array's order is the widening order.
      int ia = Array.IndexOf(Dornetor.Enums.InternalType.Numbers, a.Enum);
      if (ia >= 0)
      {
        int ib = Array.IndexOf(Dornetor.Enums.InternalType.Numbers, b.Enum);
        if (ib >= 0)
        {
          InternalType internalType = (ib > ia) ? b : a;

          // Types carrying a currency or unit are returned as they are, because WithLength would
          // drop them. Other numbers take the larger length and the larger scale of the two.
          if (internalType.Currency != null || internalType.Unit != null)
            return internalType;
          else
           return internalType.WithLength(Math.Max(a.Length, b.Length), Math.Max(a.Scale, b.Scale));
        }
      }

      // Time ranks as DateTime here, so time combined with a date kind takes the higher of the two
      // positions in the Dates array.
      int id = Array.IndexOf(Dornetor.Enums.InternalType.Dates, (a == InternalType.Time) ? Dornetor.Enums.InternalType.DateTime : a.Enum);
      if (id >= 0)
      {
        int idb = Array.IndexOf(Dornetor.Enums.InternalType.Dates, (b == InternalType.Time) ? Dornetor.Enums.InternalType.DateTime : b.Enum);
        if (idb > id)
          return b;
        else if (idb >= 0)
          return a;
      }

      // When no rule above applies, the result is TextSimple of 250 characters.
      return InternalType.TextSimple;
    }

    /// <summary>
    /// Attempts to parse the specified string into the internal type.
    /// </summary>
    /// <param name="str">The string to parse.</param>
    /// <param name="value">The resulting parsed value.</param>
    /// <param name="culture">Culture info used for formatting.</param>
    /// <param name="acceptNullOrEmpty">Accepts blank, null string values.</param>
    /// <returns>True if parsed successfully, otherwise false.</returns>
    public bool TryParse(string str, out object value, CultureInfo culture = null, bool acceptNullOrEmpty = true)
    {
      // Blank strings give null and true only when acceptNullOrEmpty is set; otherwise the method
      // returns false.
      if (string.IsNullOrWhiteSpace(str))
      {
        if (acceptNullOrEmpty)
        {
          value = null;
          return true;
        }
      }
      else
      {
        if (culture == null)
          culture = Constants.DefaultCulture;

        switch (this.Enum)
        {
          case Dornetor.Enums.InternalType.Boolean:
            bool boolean;
            // Unlike TryConvertValue, "0" and "1" are not accepted as booleans here.
            if (bool.TryParse(str, out boolean))
            {
              value = boolean;
              return true;
            }
            break;

          case Dornetor.Enums.InternalType.Byte:
            byte b;
            if (Byte.TryParse(str, out b))
            {
              value = b;
              return true;
            }
            break;

          case Dornetor.Enums.InternalType.Int16:
            Int16 i16;
            // Integer and floating-point parses here use the current thread culture, not the
            // culture argument. "%" is removed, so "50%" gives 50.
            if (Int16.TryParse(str.Replace("%", ""), out i16))
            {
              value = i16;
              return true;
            }
            break;

          case Dornetor.Enums.InternalType.Int32:
            Int32 i32;
            if (Int32.TryParse(str.Replace("%", ""), out i32))
            {
              value = i32;
              return true;
            }
            break;

          case Dornetor.Enums.InternalType.Int64:
          case Dornetor.Enums.InternalType.Duration:
            Int64 i64;
            if (long.TryParse(str.Replace("%", ""), out i64))
            {
              value = i64;
              return true;
            }
            break;

          case Dornetor.Enums.InternalType.Single:
            Single single;
            if (Single.TryParse(str.Replace("%", ""), out single))
            {
              value = single;
              return true;
            }
            break;

          case Dornetor.Enums.InternalType.Double:
            double dbl;
            if (double.TryParse(str.Replace("%", ""), out dbl))
            {
              value = dbl;
              return true;
            }
            break;

          case Dornetor.Enums.InternalType.DecimalStrict:
          case Dornetor.Enums.InternalType.Percentage:
            decimal dec;
            if (decimal.TryParse(str.Replace("%", ""), out dec))
            {
              value = dec;
              return true;
            }
            break;

          case Dornetor.Enums.InternalType.Money:
          case Dornetor.Enums.InternalType.MoneySmall:
            decimal ccy;
            // Money alone uses the given culture with currency style, accepting currency symbols
            // and thousands separators.
            if (decimal.TryParse(str.Replace("%", ""), NumberStyles.Currency, culture, out ccy))
            {
              value = ccy;
              return true;
            }
            break;

          case Dornetor.Enums.InternalType.Time:
            TimeSpan t;
            if (TimeSpan.TryParse(str, culture, out t))
            {
              value = t;
              return true;
            }

            DateTime parsedDate;
            if (System.DateTime.TryParse(str, culture, DateTimeStyles.None, out parsedDate))
            {
              if (parsedDate.ToOADate() >= 0 && parsedDate.ToOADate() <= 2)
              {
                value = parsedDate.TimeOfDay;
                return true;
              }

              // A date-time outside the first two OLE days comes back as a DateTime value, not a
              // TimeSpan.
              value = parsedDate;
              return true;
            }
            break;

          case Dornetor.Enums.InternalType.DateTime:
          case Dornetor.Enums.InternalType.DateTimeSmall:
          case Dornetor.Enums.InternalType.DateTime_old:
            DateTime dt;
            if (System.DateTime.TryParse(str, culture, DateTimeStyles.None, out dt))
            {
              value = dt;
              return true;
            }
            break;

          case Dornetor.Enums.InternalType.DateTimeOffset:
            DateTimeOffset dto;
            if (System.DateTimeOffset.TryParse(str, culture, DateTimeStyles.None, out dto))
            {
              value = dto;
              return true;
            }
            break;

          case Dornetor.Enums.InternalType.Guid:
            Guid guid;
            if (System.Guid.TryParse(str, out guid))
            {
              value = guid;
              return true;
            }
            break;

          case Dornetor.Enums.InternalType.Text:
          case Dornetor.Enums.InternalType.TextSimple:
            // Text is returned as given, untrimmed and without a length check.
            value = str;
            return true;
        }
      }

      value = null;
      return false;
    }

    /// <summary>
    /// Used fo data import, updates the current internal type to match the most general type
    /// between currentType and newValue. Example:
    /// MAX(currentType.Enum = "int32", newValue type = "double") = "double";
    /// MAX(currentType.Enum = "bit", newValue type = "bigint") = "bigint";
    /// MAX(currentType.Enum = "int64", newValue type = "decimal") = "decimal"; ...
    /// </summary>
    /// <param name="currentType">The internal type that has been detected so far.</param>
    /// <param name="newValue">The new value to consider and evaluate if a more general type must be returned.</param>
    /// <param name="culture">Culture info used for formatting.</param>
    /// <param name="ignoreDate">Avoids detecting dates from input values.</param>
    /// <returns>The internal type that results from the MAX evaluation.</returns>
    public static InternalType GetCommon(InternalType currentType, object newValue, CultureInfo culture = null, bool ignoreDate = false)
    {
      if (newValue is JValue)
        return GetCommon(currentType, ((JValue)newValue).Value, culture, ignoreDate);

      if (newValue == null || newValue == DBNull.Value)
        return currentType;

      if (currentType == null)
        return DetectFromValue(newValue, culture, ignoreDate, advancedNumberParsing: true);

      // Unlimited Unicode text is the widest type and absorbs everything, so later values are not
      // inspected.
      if (currentType.Enum == Dornetor.Enums.InternalType.Text && currentType.Length <= 0)
        return currentType;

      InternalType newType = null;
      if (!(newValue is string))
        newType = FromDotNet(newValue.GetType());
      else
      {
        string str = (string)newValue;
        if (!string.IsNullOrWhiteSpace(str))
        {
          if (culture == null)
            culture = Constants.DefaultCulture;

          bool parsed = false;
          // If the string still parses as the current type, the type stays as it is, and only a
          // failure triggers detection and widening. Types without a case here, such as text or
          // money, always go to detection.
          switch (currentType.Enum)
          {
            case Dornetor.Enums.InternalType.Boolean:
              bool boolean;
              parsed = bool.TryParse(str, out boolean);
              break;

            case Dornetor.Enums.InternalType.Byte:
              byte b;
              parsed = Byte.TryParse(str, NumberStyles.Integer, culture, out b);
              break;

            case Dornetor.Enums.InternalType.Int16:
              Int16 i16;
              parsed = Int16.TryParse(str.Replace("%", ""), NumberStyles.Integer, culture, out i16);
              break;

            case Dornetor.Enums.InternalType.Int32:
              Int32 i32;
              parsed = Int32.TryParse(str.Replace("%", ""), NumberStyles.Integer, culture, out i32);
              break;

            case Dornetor.Enums.InternalType.Int64:
            case Dornetor.Enums.InternalType.Duration:
              Int64 i64;
              parsed = long.TryParse(str.Replace("%", ""), NumberStyles.Integer, culture, out i64);
              break;

            case Dornetor.Enums.InternalType.Single:
              Single single;
              parsed = Single.TryParse(str.Replace("%", ""), NumberStyles.Any, culture, out single);
              break;

            case Dornetor.Enums.InternalType.Double:
              double dbl;
              parsed = double.TryParse(str.Replace("%", ""), NumberStyles.Any, culture, out dbl);
              break;

            case Dornetor.Enums.InternalType.DecimalStrict:
            case Dornetor.Enums.InternalType.Percentage:
              decimal dec;
              parsed = decimal.TryParse(str.Replace("%", ""), NumberStyles.Any, culture, out dec);
              break;

            case Dornetor.Enums.InternalType.Time:
              TimeSpan t;
              parsed = TimeSpan.TryParse(str, culture, out t);
              if (parsed)
                break;

              DateTime parsedDateTime;
              parsed = System.DateTime.TryParse(str, culture, DateTimeStyles.None, out parsedDateTime);
              // A time value that parses only as a full date-time outside the first two OLE days
              // promotes the current type to DateTime.
              if (!parsed || parsedDateTime.ToOADate() >= 0 && parsedDateTime.ToOADate() <= 2)
                break;

              currentType = DateTime;
              parsed = true;              
              break;

            case Dornetor.Enums.InternalType.DateTime:
            case Dornetor.Enums.InternalType.DateTimeSmall:
            case Dornetor.Enums.InternalType.DateTime_old:
              DateTime dt;
              parsed = System.DateTime.TryParse(str, culture, DateTimeStyles.None, out dt);
              break;

            case Dornetor.Enums.InternalType.DateTimeOffset:
              DateTimeOffset dto;
              parsed = System.DateTimeOffset.TryParse(str, culture, DateTimeStyles.None, out dto);
              break;
          }

          // For example, textsimple(250) followed by a 300-character string detects unlimited
          // text, and the merge below yields unlimited Text.
          if (!parsed)
            newType = DetectFromValue(newValue, culture, ignoreDate, advancedNumberParsing: true);
        }
      }

      // Non-string values and failed parses are merged with the current type. A blank string
      // leaves newType null and keeps the current type.
      return (newType == null) ? currentType : InternalType.GetCommon(currentType, newType);
    }

    /// <summary>
    /// Tests if a source type can be converted to a destination type. Example: currency = percentage? TRUE,
    /// int64 = bit? FALSE.
    /// </summary>
    /// <param name="sourceType">The internal type to test against the destination type.</param>
    /// <param name="destinationType">The source type to test.</param>
    /// <returns>True when the source type is compatible with the destination type.</returns>
    public static bool IsCompatible(InternalType sourceType, InternalType destinationType)
    {
        if (sourceType == null || destinationType == null)
            return false;

        // Only enums are compared, so text(500) counts as compatible with text(100).
        if (sourceType.Is(destinationType.Enum))
            return true;

        InternalType commonType = InternalType.GetCommon(sourceType, destinationType);
        // The types are compatible when merging gives the destination's enum, that is, when the
        // destination is already the wider of the two.
        return destinationType.Is(commonType.Enum);

    }
    #endregion

    #region Current type value parsing
    /// <summary>
    /// Tests if a Type can be converted to this destination type. Example: currency = percentage? TRUE,
    /// int64 = bit? FALSE.
    /// </summary>
    /// <param name="destinationType">The destination type</param>
    /// <returns>True when the source type is compatible with the destination type.</returns>
    public bool IsCompatibleWith(InternalType destinationType)
    {
        return IsCompatible(this, destinationType);
    }

    /// <summary>
    /// Accepts/Converts a source type to this destination type. Example: currency &lt;= percentage? TRUE,
    /// int64 &lt;= bit? FALSE.
    /// </summary>
    /// <param name="sourceType">The internal type to test against the destination type.</param>
    /// <returns>True when the source type is compatible with the destination type.</returns>
    public bool Accept(InternalType sourceType)
    {
        return IsCompatible(sourceType, this);
    }

    /// <summary>
    /// Converts any value to an SQL-Safe value (Convert value to proper type, then back to string,
    /// escape and put in quotes when needed).
    /// </summary>
    /// <param name="value">The value to convert into safe SQL usable value.</param>
    /// <returns>An SQL-Safe version of the value.</returns>
    public string ToSafeSql(object value)
    {
      if (value == null || value == DBNull.Value)
        return "NULL";

      // Booleans become 0 or 1, as for SQL Server bit.
      if (this.Enum == Dornetor.Enums.InternalType.Boolean)
        return (!System.Convert.ToBoolean(value)) ? "0" : "1";

      // Integers are written as plain digits.
      if (this.IsInteger())
        return System.Convert.ToInt64(value).ToString();

      // Commas become dots and the value is parsed with the invariant culture, so "1,5" and 1.5
      // both give "1.5".
      if (this.IsNumber())
        return System.Convert.ToDecimal(value.ToString().Replace(",", "."), CultureInfo.InvariantCulture).ToString(CultureInfo.InvariantCulture);

      // Unicode text gets the N prefix, and single quotes are doubled, so it's becomes N'it''s'.
      if (this.Enum == Dornetor.Enums.InternalType.Text)
        return "N'" + value.ToString().Replace("'", "''") + "'";

      // All other types, dates included, are quoted from their ToString, which depends on the
      // current culture.
      return "'" + value.ToString().Replace("'", "''") + "'";
    }
    #endregion

    #region Size Estimation
    /// <summary>
    /// Gets the estimated SQL Server data type size in bytes depending on the type and on the actual
    /// data size (must take the exact actual data size for text, varbinary).
    /// </summary>
    /// <param name="actualSize">Actual number of chars or bytes.</param>
    /// <returns>The estimated size in bytes.</returns>
    public long GetSqlServerSize(int actualSize)
    {
      switch (this.Enum)
      {
        // Modern fixed size types.
        case Dornetor.Enums.InternalType.Binary: return this.Length;

        // Modern variable size types.
        case Dornetor.Enums.InternalType.SqlServerVarbinary:
        case Dornetor.Enums.InternalType.TextSimple:
          // Variable-size types add a 2-byte length prefix, so 100 bytes of varchar count as 102.
          return 2 + (actualSize * 1);

        case Dornetor.Enums.InternalType.Text:
        case Dornetor.Enums.InternalType.Json:
          // Unicode takes 2 bytes per character. The 2L keeps the product in long so large sizes
          // do not overflow int; 100 characters give 202.
          return 2 + (actualSize * 2L);

        // Legacy fixed size types.
        case Dornetor.Enums.InternalType.Byte:
        case Dornetor.Enums.InternalType.Boolean: return 1;
        case Dornetor.Enums.InternalType.Int16: return 2;

        case Dornetor.Enums.InternalType.Single:
        case Dornetor.Enums.InternalType.MoneySmall:
        case Dornetor.Enums.InternalType.Int32:
          return 4;

        case Dornetor.Enums.InternalType.Double:
        case Dornetor.Enums.InternalType.Int64:
        case Dornetor.Enums.InternalType.Money:
        case Dornetor.Enums.InternalType.Duration:
        case Dornetor.Enums.InternalType.Id:
          return 8;

        case Dornetor.Enums.InternalType.Guid: return 16;

        case Dornetor.Enums.InternalType.Percentage:
        case Dornetor.Enums.InternalType.DecimalStrict:
          // The size is chosen by precision from the Length field: 18 gives 9 bytes, 19 gives 13
          // and the default 28 gives 17.
          if (this.Length < 9) return 5;
          else if (this.Length < 19) return 9;
          else if (this.Length < 28) return 13;
          else return 17;

        case Dornetor.Enums.InternalType.Date: return 3;

        case Dornetor.Enums.InternalType.DateTimeSmall: return 4;
        case Dornetor.Enums.InternalType.DateTime_old: return 8;

        case Dornetor.Enums.InternalType.DateTime:
          // Length is read here as fractional-second precision. The constructor leaves it at 0 for
          // datetime, which gives 6.
          if (this.Length < 3) return 6;
          else if (this.Length < 5) return 7;
          else return 8;

        case Dornetor.Enums.InternalType.DateTimeOffset: return 10;

        case Dornetor.Enums.InternalType.Time: return 5;
      }

      // Unlisted types report 0.
      return 0;
    }

    /// <summary>
    /// Gets the estimated SQL Server data type size in bytes depending on the type and on the actual
    /// data size.
    /// </summary>
    /// <param name="value">Value to analyze.</param>
    /// <returns>The estimated size in bytes.</returns>
    public long GetSqlServerSize(object value)
    {
      switch (this.Enum)
      {
        case Dornetor.Enums.InternalType.SqlServerVarbinary:
        case Dornetor.Enums.InternalType.TextSimple:
        case Dornetor.Enums.InternalType.Text:
        case Dornetor.Enums.InternalType.Json:
          return (value as string)?.Length ?? (value as Array)?.Length ?? 0;
      }

      return this.GetSqlServerSize(0);
    }
    #endregion

    #region Parsing Helpers
    /// <summary>
    /// Converts an object to an integer.
    /// </summary>
    /// <param name="obj">The object to convert</param>
    /// <returns>The converted integer value or 0</returns>
    private int ObjectToInteger(object obj)
    {
        if (obj != null)
        {
            // Boxed ints are taken directly. Anything else goes through its text and int.TryParse,
            // so "max", 19.5 or an out-of-range long give 0.
            if (obj is int)
                return (int)obj;

            int i;
            if (int.TryParse(obj.ToString(), out i))
                return i;
        }

        return 0;
    }
    #endregion

    #region Translation
    private string __(string resourceName)
    {
      // ResourceManager.GetString returns null for a missing key, and callers pass that null on.
      return Resources.Types.ResourceManager.GetString(resourceName);
    }
    #endregion
  }
}
