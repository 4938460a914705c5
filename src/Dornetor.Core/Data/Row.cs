namespace Dornetor.Data
{
    /// <summary>
    /// A row of a Table: one value per column, in the table's column order.
    /// </summary>
    public class Row
    {
        /// <summary>
        /// The values; a field so that the table can resize it in place when a column is inserted.
        /// </summary>
        public object[] Values;

        /// <summary>
        /// The table whose columns the values follow.
        /// </summary>
        public Table Table { get; private set; }

        public Row(Table table) : this(table, new object[table.ColumnsCount]) { }

        public Row(Table table, object[] values)
        {
            this.Table = table;
            this.Values = values;
        }

        public void SetTable(Table table)
        {
            this.Table = table;
        }

        public object this[int index]
        {
            get => this.Values[index];
            set => this.Values[index] = value;
        }

        public object this[Column column]
        {
            get => this.Values[this.Table.GetColumnIndex(column)];
            set => this.Values[this.Table.GetColumnIndex(column)] = value;
        }
    }
}
