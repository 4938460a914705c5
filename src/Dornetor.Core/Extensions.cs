using Dornetor.Types;
using System;
using System.Data;

namespace Dornetor
{
  // Informing the uniquekey to a datacolumn:
  // ExtendedProperties.Add("UniqueKey", true);
  public static class Extensions
  {
    /// <summary>
    /// Adds new column to required type
    /// </summary>
    public static DataColumn Add(this DataColumnCollection columns, String columnName, InternalType internalType, Boolean uniqueKey = false)
    {
      var newColumn = new DataColumn(columnName);

      // A null type leaves the column at DataColumn's default data type; the type, when given, is
      // applied before the column joins the collection.
      if (internalType != null)
        internalType.UpdateDataColumn(newColumn);

      // Only marks the column through ExtendedProperties; no constraint is created, so duplicates
      // are not rejected here.
      if (uniqueKey)
        newColumn.ExtendedProperties.Add("UniqueKey", true);

      columns.Add(newColumn);

      return newColumn;
    }

    /// <summary>
    /// Adds new interna type data column
    /// </summary>
    public static DataColumn Add(this DataColumnCollection columns, String columnName, String internalType, Boolean uniqueKey = false)
    {
      // The text is wrapped in a new InternalType, so it is never null on this path.
      return Add(columns, columnName, new InternalType(internalType), uniqueKey);
    }
  }

}
