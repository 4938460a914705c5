using System;
using System.Collections.Generic;
using Dornetor.Types;

namespace Dornetor.Data
{
    /// <summary>
    /// Represents a column of a <see cref="Table"/> feed from Server.
    /// </summary>
    public class Column
    {
        /// <summary>
        /// The name of the column.
        /// </summary>
        public string Name;

        /// <summary>
        /// The internal data type of the column. You can use <see cref="GetInternalType"/> to convert it to an <see cref="InternalType"/> instance.
        /// </summary>
        public string InternalType;

        /// <summary>
        /// Determines whether the column is part of the table's unique key.    
        /// </summary>
        public bool? IsKey;

        /// <summary>
        /// Determines whether the column is NULLable or not.
        /// </summary>
        public bool? IsNullable;

        /// <summary>
        /// Initializes a new instance of the <see cref="Column"/> class.
        /// </summary>
        /// <param name="name">The name of the column</param>
        /// <param name="internalType">The internal type of the column.</param>
        /// <param name="isKey">Determines whether the column is part of the table's unique key.</param>
        /// <param name="isNullable">Determines whether the column is NULLable or not.</param>
        public Column(string name, string internalType, bool? isKey = null, bool? isNullable = null)
        {
            // Both constructors reject a null name because equality and hashing read Name without
            // a null check.
            if (name == null)
                throw new ArgumentNullException(nameof(name));
            this.Name = name;
            if (internalType == null)
                throw new ArgumentNullException(nameof(internalType));
            // The type is kept as a string; GetInternalType parses it on each call, so an
            // unparsable value only fails there.
            this.InternalType = internalType;
            this.IsKey = isKey;
            this.IsNullable = isNullable;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="Column"/> class.
        /// </summary>
        /// <param name="name">The name of the column</param>
        /// <param name="internalType">The internal type of the column.</param>
        /// <param name="isKey">Determines whether the column is part of the table's unique key.</param>
        /// <param name="isNullable">Determines whether the column is NULLable or not.</param>
        public Column(string name, InternalType internalType, bool? isKey = null, bool? isNullable = null)
        {
            if (name == null)
                throw new ArgumentNullException(nameof(name));
            this.Name = name;
            if (internalType == null)
                throw new ArgumentNullException(nameof(internalType));
            // Stored through ToString so both constructors keep the same string form of the type.
            this.InternalType = internalType.ToString();
            this.IsKey = isKey;
            this.IsNullable = isNullable;
        }

        /// <summary>
        /// Get the internal type of the column as an <see cref="InternalType"/> instance.
        /// </summary>
        public InternalType GetInternalType()
        {
            return this.InternalType != null ? new InternalType(this.InternalType) : null;
        }

        /// <summary>
        /// Two columns are equal when their names match ignoring case; type, key and nullability
        /// play no part, and a subclass instance never equals a Column.
        /// </summary>
        public override bool Equals(object obj)
        {
            if (obj == null || obj.GetType() != typeof(Column))
                return false;
            var y = (Column)obj;
            return string.Equals(this.Name, y.Name, StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Upper-casing the name keeps the hash consistent with the case-insensitive Equals, so
        /// "Id" and "ID" land in the same bucket.
        /// </summary>
        public override int GetHashCode()
        {
            return this.Name.ToUpperInvariant().GetHashCode();
        }

        /// <summary>
        /// Compares by name ignoring case, the same rule Table uses to reject duplicate columns.
        /// </summary>
        public class ColumnComparer : IEqualityComparer<Column>
        {
            public bool Equals(Column x, Column y)
            {
                // Throws on a null argument rather than treating two nulls as equal.
                return string.Equals(x.Name, y.Name, StringComparison.OrdinalIgnoreCase);
            }

            public int GetHashCode(Column obj)
            {
                return obj.GetHashCode();
            }
        }
    }
}
