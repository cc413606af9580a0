using System;
using System.Data;

namespace DevExpress.XtraReports.Design.DataAccess.Sql {
    public class StubDataReader : IDataReader {
        bool isClosed;
        public object this[int i] { get { throw new IndexOutOfRangeException(); } }
        public object this[string name] { get { throw new IndexOutOfRangeException(); } }
        public int Depth { get { return 0; } }
        public bool IsClosed { get { return isClosed; } }
        public int RecordsAffected { get { return -1; } }
        public int FieldCount { get { return 0; } }
        public void Close() { isClosed = true; }
        public void Dispose() { Close(); }
        public DataTable GetSchemaTable() { return new DataTable(); }
        public bool NextResult() { return false; }
        public bool Read() { return false; }
        public bool GetBoolean(int i) { throw new IndexOutOfRangeException(); }
        public byte GetByte(int i) { throw new IndexOutOfRangeException(); }
        public long GetBytes(int i, long fieldOffset, byte[] buffer, int bufferoffset, int length) { throw new IndexOutOfRangeException(); }
        public char GetChar(int i) { throw new IndexOutOfRangeException(); }
        public long GetChars(int i, long fieldoffset, char[] buffer, int bufferoffset, int length) { throw new IndexOutOfRangeException(); }
        public IDataReader GetData(int i) { throw new IndexOutOfRangeException(); }
        public string GetDataTypeName(int i) { throw new IndexOutOfRangeException(); }
        public DateTime GetDateTime(int i) { throw new IndexOutOfRangeException(); }
        public decimal GetDecimal(int i) { throw new IndexOutOfRangeException(); }
        public double GetDouble(int i) { throw new IndexOutOfRangeException(); }
        public Type GetFieldType(int i) { throw new IndexOutOfRangeException(); }
        public float GetFloat(int i) { throw new IndexOutOfRangeException(); }
        public Guid GetGuid(int i) { throw new IndexOutOfRangeException(); }
        public short GetInt16(int i) { throw new IndexOutOfRangeException(); }
        public int GetInt32(int i) { throw new IndexOutOfRangeException(); }
        public long GetInt64(int i) { throw new IndexOutOfRangeException(); }
        public string GetName(int i) { throw new IndexOutOfRangeException(); }
        public int GetOrdinal(string name) { throw new IndexOutOfRangeException(); }
        public string GetString(int i) { throw new IndexOutOfRangeException(); }
        public object GetValue(int i) { throw new IndexOutOfRangeException(); }
        public int GetValues(object[] values) { return 0; }
        public bool IsDBNull(int i) { throw new IndexOutOfRangeException(); }
    }
}
