using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Data;
using System.Globalization;
using System.Linq;
using Dornetor.Exceptions;
using Dornetor.Types;

namespace Dornetor.Data
{
/// <summary>
/// Represents a table that was feed with data from Server.
/// </summary>
public class Table
{
    /// <summary>
    /// Both lists stay private; callers see them only through the read-only views below.
    /// </summary>
    private readonly List<Column> _columns = new List<Column>();
    private readonly List<Row> _rows = new List<Row>();

    /// <summary>
    /// A read-only list of columns for the table.
    /// </summary>
    public readonly ReadOnlyCollection<Column> Columns;

    /// <summary>
    /// A read-only list of rows for the table.
    /// </summary>
    public readonly IReadOnlyList<Row> Rows;

    /// <summary>
    /// Gets or sets the table name (may be null).
    /// </summary>
    public string Name { get; set; }

    public Table()
    {
        this.Columns = this._columns.AsReadOnly();
        this.Rows = this._rows.AsReadOnly();
    }

    /// <summary>
    /// Gets the number of columns.
    /// </summary>
    public int ColumnsCount => this._columns.Count;

    /// <summary>
    /// Gets a column by its name or null if the column doesn't exist.
    /// </summary>
    public Column this[string columnName]
        => columnName == null ? throw new ArgumentNullException() : this._columns.Where(c => StringUtils.EqualsIgnoreCase(columnName, c.Name)).FirstOrDefault();

    /// <summary>
    /// Add a column to the table.
    /// </summary>
    /// <param name="column">The column instance.</param>
    public void AddColumn(Column column)
    {
        this.InsertColumn(column, this._columns.Count);
    }

    /// <summary>
    /// Add a column to the table.
    /// </summary>
    /// <param name="columnName">The name of the columns.</param>
    /// <param name="internalType">The internal type of the column.</param>
    /// <param name="isKey">Indicates whether the column is unique key of the table.</param>
    /// <param name="isNullable">Indicates whether the column is NULLable.</param>
    public Column AddColumn(string columnName, string internalType, bool? isKey = null, bool? isNullable = null)
    {
        var column = new Column(columnName, internalType, isKey, isNullable);
        this.AddColumn(column);
        return column;
    }

    /// <summary>
    /// Add a column to the table.
    /// </summary>
    /// <param name="columnName">The name of the columns.</param>
    /// <param name="internalType">The internal type of the column.</param>
    /// <param name="isKey">Indicates whether the column is unique key of the table.</param>
    /// <param name="isNullable">Indicates whether the column is NULLable.</param>
    public Column AddColumn(string columnName, InternalType internalType, bool? isKey = null, bool? isNullable = null)
    {
        var column = new Column(columnName, internalType, isKey, isNullable);
        this.AddColumn(column);
        return column;
    }

    /// <summary>
    /// Insert a column to the table at the given index.
    /// </summary>
    /// <param name="column">The column instance.</param>
    /// <param name="index">The index.</param>
    public void InsertColumn(Column column, int index)
    {
        if (column == null)
            throw new ArgumentNullException(nameof(column));
        // An index equal to the count appends at the end.
        if (index < 0 || index > this._columns.Count)
            throw new ArgumentOutOfRangeException(nameof(index));

        // Check if column already exists
        var comparer = new Column.ColumnComparer();
        // Names must be unique ignoring case; a duplicate throws before anything is changed.
        foreach (var c in this._columns)
            if (comparer.Equals(c, column))
                throw new DornetorException("The column already exists.");

        // Inserted before existing rows are widened, so the count used below already includes the
        // new column.
        this._columns.Insert(index, column);

        if (this.RowsCount > 0)
        {
            bool first = index == 0, last = index == this._columns.Count - 1;
            foreach (Row row in this._rows)
            {
                // Appending only grows each row, leaving the new slot null.
                if (last)
                    Array.Resize(ref row.Values, this._columns.Count);
                else
                {
                    // Otherwise values from index onward shift right by one and the new slot stays
                    // null, e.g. inserting at 1 turns [a, b] into [a, null, b].
                    object[] newValues = new object[this._columns.Count];
                    if (!first)
                        Array.Copy(row.Values, 0, newValues, 0, index);
                    Array.Copy(row.Values, index, newValues, index + 1, row.Values.Length - index);
                    row.Values = newValues;
                }
            }
        }
    }

    /// <summary>
    /// Get a column by name.
    /// </summary>
    /// <param name="columnName">The column name.</param>
    public Column GetColumn(string columnName)
    {
        // Unlike the string indexer, a null name returns null instead of throwing.
        return this._columns.Where(c => StringUtils.EqualsIgnoreCase(columnName, c.Name)).FirstOrDefault();
    }

    /// <summary>
    /// Get the index of the column in the column list by column name.
    /// </summary>
    /// <param name="columnName">The column name.</param>
    public int GetColumnIndex(string columnName)
    {
        for (int i = 0; i < this._columns.Count; ++i)
            if (StringUtils.EqualsIgnoreCase(columnName, this._columns[i].Name))
                return i;
        // -1 means no column has that name.
        return -1;
    }

    /// <summary>
    /// Get the index of the column in the column list.
    /// </summary>
    /// <param name="column">The column.</param>
    public int GetColumnIndex(Column column)
    {
        return this._columns.IndexOf(column);
    }

    /// <summary>
    /// Gets the number of rows.
    /// </summary>
    public int RowsCount => this.Rows.Count;

    /// <summary>
    /// Gets a row by index.
    /// </summary>
    public Row this[int rowIndex] => this._rows[rowIndex];

    /// <summary>
    /// Adds a row to the table.
    /// </summary>
    /// <param name="values">The row values.</param>
    public void AddRow(params object[] values)
    {
        if (values == null)
            throw new ArgumentNullException();
        // Each row must hold exactly one value per column; a missing or extra value is rejected.
        if (values.Length != this.ColumnsCount)
            throw new ArgumentException("The number of values must match the number of columns.");
        this._rows.Add(new Row(this, values));
    }

    /// <summary>
    /// Adds a row to the table.
    /// </summary>
    /// <param name="row">The row to add.</param>
    public void AddRow(Row row)
    {
        if (row == null)
            throw new ArgumentNullException();
        if (row.Values.Length != this.ColumnsCount)
            throw new ArgumentException("The number of values must match the number of columns.");
        // The row is bound to this table, since its values are tied to this table's column order.
        row.SetTable(this);
        this._rows.Add(row);
    }

    /// <summary>
    /// Converts each value to its column's type; on failure it returns false with error set, adds
    /// nothing, and leaves the error from the failing column.
    /// </summary>
    public bool TryAddRow(
        object[] values, out DornetorException error,
        CultureInfo culture = null, bool strictStringParsing = false)
    {
        if (values == null)
            throw new ArgumentNullException();
        // A wrong count is reported through error rather than thrown; only a null array throws.
        if (values.Length != this.ColumnsCount)
        {
            error = new DornetorException("The number of values must match the number of columns.");
            return false;
        }

        var convertedValues = new object[this.ColumnsCount];
        for (int i = 0; i < this.ColumnsCount; ++i)
        {
            if (!this._columns[i].GetInternalType().TryConvertValue(
                values[i], out convertedValues[i], out error,
                culture, strictStringParsing))
            {
                return false;
            }
        }

        this._rows.Add(new Row(this, convertedValues));
        error = null;
        return true;
    }

    /// <summary>
    /// Create a new row.
    /// </summary>
    public Row NewRow()
    {
        return new Row(this);
    }

    /// <summary>
    /// Remove all rows.
    /// </summary>
    public void ClearRows()
    {
        this._rows.Clear();
    }

    /// <summary>
    /// Get a data reader over the table's rows.
    /// </summary>
    public TableReader GetReader()
    {
        return new TableReader(this);
    }
}

/// <summary>
/// Forward-only IDataReader over a table, e.g. for bulk copy; it owns no resources so closing and
/// disposing do nothing.
/// </summary>
public class TableReader : IDataReader
{
    public TableReader(Table table)
    {
        this.Table = table;
    }

    public readonly Table Table;

    public Row Row { get; private set; }

    /// <summary>
    /// Starts before the first row; Read must be called before any value is read.
    /// </summary>
    public int RowIndex { get; private set; } = -1;

    public object this[int i]
    {
        get
        {
            return this.Row[i];
        }
    }

    public object this[string name]
    {
        get
        {
            // An unknown name yields index -1, which the row lookup receives as is.
            return this.Row[this.Table.GetColumnIndex(name)];
        }
    }

    public int Depth { get { return 0; } }

    public bool IsClosed { get { return false; } }

    public int RecordsAffected { get { return 0; } }

    public int FieldCount { get { return this.Table.ColumnsCount; } }

    public void Close()
    {
        // Do nothing
    }

    public void Dispose()
    {
        // Do nothing
    }

    public bool GetBoolean(int i)
    {
        return (bool)this.Row[i];
    }

    public byte GetByte(int i)
    {
        return (byte)this.Row[i];
    }

    public long GetBytes(int i, long fieldOffset, byte[] buffer, int bufferoffset, int length)
    {
        var bytes = (byte[])this.Row[i];
        // Copies at most length bytes from fieldOffset and returns the count copied, so the last
        // chunk of a chunked read may be shorter and a read from the end gives 0.
        int count = (int)Math.Min(length, bytes.Length - fieldOffset);
        Array.Copy(bytes, fieldOffset, buffer, bufferoffset, count);
        return count;
    }

    public char GetChar(int i)
    {
        return (char)this.Row[i];
    }

    public long GetChars(int i, long fieldoffset, char[] buffer, int bufferoffset, int length)
    {
        var chars = (char[])this.Row[i];
        int count = (int)Math.Min(length, chars.Length - fieldoffset);
        Array.Copy(chars, fieldoffset, buffer, bufferoffset, count);
        return count;
    }

    public IDataReader GetData(int i)
    {
        throw new NotSupportedException();
    }

    public string GetDataTypeName(int i)
    {
        return this.Table.Columns[i].InternalType;
    }

    public DateTime GetDateTime(int i)
    {
        return (DateTime)this.Row[i];
    }

    public decimal GetDecimal(int i)
    {
        return (decimal)this.Row[i];
    }

    public double GetDouble(int i)
    {
        return (double)this.Row[i];
    }

    public Type GetFieldType(int i)
    {
        return this.Table.Columns[i].GetInternalType().ToDotNet();
    }

    public float GetFloat(int i)
    {
        return (float)this.Row[i];
    }

    public Guid GetGuid(int i)
    {
        return (Guid)this.Row[i];
    }

    public short GetInt16(int i)
    {
        return (short)this.Row[i];
    }

    public int GetInt32(int i)
    {
        return (int)this.Row[i];
    }

    public long GetInt64(int i)
    {
        return (long)this.Row[i];
    }

    public string GetName(int i)
    {
        return this.Table.Columns[i].Name;
    }

    public int GetOrdinal(string name)
    {
        return this.Table.GetColumnIndex(name);
    }

    public DataTable GetSchemaTable()
    {
        throw new NotSupportedException();
    }

    public string GetString(int i)
    {
        return (string)this.Row[i];
    }

    public object GetValue(int i)
    {
        return this.Row[i];
    }

    public int GetValues(object[] values)
    {
        // Copies as many values as both arrays hold and returns that count.
        int count = Math.Min(values.Length, this.Row.Values.Length);
        Array.Copy(this.Row.Values, values, count);
        return count;
    }

    public bool IsDBNull(int i)
    {
        // Only DBNull counts as null here; a plain null value returns false.
        return DBNull.Value.Equals(this.Row[i]);
    }

    public bool NextResult()
    {
        throw new NotSupportedException();
    }

    public bool Read()
    {
        int next = this.RowIndex + 1;
        // Past the last row RowIndex and Row keep their last values and false is returned.
        if (next < this.Table.RowsCount)
        {
            this.RowIndex = next;
            this.Row = this.Table[next];
            return true;
        }

        return false;
    }
}
}
