// Part of the Devart dotConnect stand-in (not the vendor's code): a data reader that hands every
// member on to the driver's reader underneath. The stand-in readers derive from it and override
// only the members whose answers differ, reading the driver's reader as Inner; GetValues and the
// indexers go through GetValue.
using System;
using System.Collections;
using System.Data;
using System.Data.Common;

namespace Devart.Common
{
    /// <summary>
    /// The enumerator is a DbEnumerator over this reader rather than the inner one, so the records
    /// it yields also take any value a subclass gives in GetValue. Close hands on to the inner
    /// reader, and disposing (with disposing true) disposes the inner reader before the base
    /// class's own disposal.
    /// </summary>
    public abstract class ForwardingDataReader<TReader> : DbDataReader where TReader : DbDataReader
    {
        protected ForwardingDataReader(TReader inner) { Inner = inner; }

        protected TReader Inner { get; }

        public override int GetValues(object[] values)
        {
            int count = Math.Min(values.Length, FieldCount);
            for (int i = 0; i < count; i++) values[i] = GetValue(i);
            return count;
        }

        public override object this[int ordinal] => GetValue(ordinal);
        public override object this[string name] => GetValue(GetOrdinal(name));

        public override DataTable GetSchemaTable() => Inner.GetSchemaTable();
        public override string GetDataTypeName(int ordinal) => Inner.GetDataTypeName(ordinal);
        public override object GetValue(int ordinal) => Inner.GetValue(ordinal);
        public override string GetString(int ordinal) => Inner.GetString(ordinal);
        public override int FieldCount => Inner.FieldCount;
        public override int Depth => Inner.Depth;
        public override bool HasRows => Inner.HasRows;
        public override bool IsClosed => Inner.IsClosed;
        public override int RecordsAffected => Inner.RecordsAffected;
        public override bool Read() => Inner.Read();
        public override bool NextResult() => Inner.NextResult();
        public override bool GetBoolean(int ordinal) => Inner.GetBoolean(ordinal);
        public override byte GetByte(int ordinal) => Inner.GetByte(ordinal);
        public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length) => Inner.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length);
        public override char GetChar(int ordinal) => Inner.GetChar(ordinal);
        public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length) => Inner.GetChars(ordinal, dataOffset, buffer, bufferOffset, length);
        public override DateTime GetDateTime(int ordinal) => Inner.GetDateTime(ordinal);
        public override decimal GetDecimal(int ordinal) => Inner.GetDecimal(ordinal);
        public override double GetDouble(int ordinal) => Inner.GetDouble(ordinal);
        public override float GetFloat(int ordinal) => Inner.GetFloat(ordinal);
        public override Guid GetGuid(int ordinal) => Inner.GetGuid(ordinal);
        public override short GetInt16(int ordinal) => Inner.GetInt16(ordinal);
        public override int GetInt32(int ordinal) => Inner.GetInt32(ordinal);
        public override long GetInt64(int ordinal) => Inner.GetInt64(ordinal);
        public override Type GetFieldType(int ordinal) => Inner.GetFieldType(ordinal);
        public override string GetName(int ordinal) => Inner.GetName(ordinal);
        public override int GetOrdinal(string name) => Inner.GetOrdinal(name);
        public override bool IsDBNull(int ordinal) => Inner.IsDBNull(ordinal);
        public override IEnumerator GetEnumerator() => new DbEnumerator(this);
        public override void Close() => Inner.Close();

        protected override void Dispose(bool disposing)
        {
            if (disposing) Inner.Dispose();
            base.Dispose(disposing);
        }
    }
}
