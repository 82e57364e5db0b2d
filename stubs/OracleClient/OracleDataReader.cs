// Stand-in for System.Data.OracleClient over PostgreSQL: OracleDataReader and OracleDataAdapter,
// handing on to Npgsql. Rows come back as Oracle gives them: unquoted column names in upper case
// (PostgreSQL folds them to lower case; a name with capitals was quoted and stays as it is) and
// integers as Decimal (Oracle's NUMBER).
using System.Collections;
using System.Data.Common;
using Npgsql;

namespace System.Data.OracleClient
{
    public sealed class OracleDataReader : DbDataReader
    {
        private readonly DbDataReader inner;
        private readonly Action onClose;
        private bool closed;

        internal OracleDataReader(DbDataReader inner, Action onClose) { this.inner = inner; this.onClose = onClose; }

        private static bool IsInteger(Type t) => t == typeof(short) || t == typeof(int) || t == typeof(long);

        public override int FieldCount => inner.FieldCount;
        public override bool HasRows => inner.HasRows;
        public override bool IsClosed => closed;
        public override int RecordsAffected => inner.RecordsAffected;
        public override int Depth => 0;
        public override object this[int ordinal] => GetValue(ordinal);
        public override object this[string name] => GetValue(GetOrdinal(name));

        public override string GetName(int ordinal)
        {
            string n = inner.GetName(ordinal);
            return n == n.ToLowerInvariant() ? n.ToUpperInvariant() : n;
        }
        public override int GetOrdinal(string name)
        {
            for (int i = 0; i < FieldCount; i++)
                if (string.Equals(GetName(i), name, StringComparison.OrdinalIgnoreCase)) return i;
            throw new IndexOutOfRangeException(name);
        }
        public override Type GetFieldType(int ordinal) => IsInteger(inner.GetFieldType(ordinal)) ? typeof(decimal) : inner.GetFieldType(ordinal);
        public override string GetDataTypeName(int ordinal) => inner.GetDataTypeName(ordinal);
        public override object GetValue(int ordinal)
        {
            object v = inner.GetValue(ordinal);
            return v is short || v is int || v is long ? Convert.ToDecimal(v) : v;
        }
        public override int GetValues(object[] values)
        {
            int n = Math.Min(values.Length, FieldCount);
            for (int i = 0; i < n; i++) values[i] = GetValue(i);
            return n;
        }
        public override bool IsDBNull(int ordinal) => inner.IsDBNull(ordinal);
        public override bool GetBoolean(int ordinal) => Convert.ToBoolean(GetValue(ordinal));
        public override byte GetByte(int ordinal) => Convert.ToByte(GetValue(ordinal));
        public override long GetBytes(int ordinal, long dataOffset, byte[] buffer, int bufferOffset, int length) => inner.GetBytes(ordinal, dataOffset, buffer, bufferOffset, length);
        public override char GetChar(int ordinal) => Convert.ToChar(GetValue(ordinal));
        public override long GetChars(int ordinal, long dataOffset, char[] buffer, int bufferOffset, int length) => inner.GetChars(ordinal, dataOffset, buffer, bufferOffset, length);
        public override DateTime GetDateTime(int ordinal) => Convert.ToDateTime(GetValue(ordinal));
        public override decimal GetDecimal(int ordinal) => Convert.ToDecimal(GetValue(ordinal));
        public override double GetDouble(int ordinal) => Convert.ToDouble(GetValue(ordinal));
        public override float GetFloat(int ordinal) => Convert.ToSingle(GetValue(ordinal));
        public override Guid GetGuid(int ordinal) => inner.GetGuid(ordinal);
        public override short GetInt16(int ordinal) => Convert.ToInt16(GetValue(ordinal));
        public override int GetInt32(int ordinal) => Convert.ToInt32(GetValue(ordinal));
        public override long GetInt64(int ordinal) => Convert.ToInt64(GetValue(ordinal));
        public override string GetString(int ordinal) => Convert.ToString(GetValue(ordinal));
        public override bool Read() => inner.Read();
        public override bool NextResult() => inner.NextResult();
        public override IEnumerator GetEnumerator() => new DbEnumerator(this);

        // DataTable.Load reads this; the key columns Oracle would report are not looked up.
        public override DataTable GetSchemaTable()
        {
            var t = new DataTable("SchemaTable");
            t.Columns.Add("ColumnName", typeof(string));
            t.Columns.Add("ColumnOrdinal", typeof(int));
            t.Columns.Add("ColumnSize", typeof(int));
            t.Columns.Add("NumericPrecision", typeof(short));
            t.Columns.Add("NumericScale", typeof(short));
            t.Columns.Add("DataType", typeof(Type));
            t.Columns.Add("AllowDBNull", typeof(bool));
            t.Columns.Add("IsKey", typeof(bool));
            t.Columns.Add("IsUnique", typeof(bool));
            t.Columns.Add("IsLong", typeof(bool));
            t.Columns.Add("IsReadOnly", typeof(bool));
            t.Columns.Add("IsAutoIncrement", typeof(bool));
            t.Columns.Add("BaseColumnName", typeof(string));
            // ColumnSize stays -1, precision and scale stay null and AllowDBNull is true for every
            // column, whereas the real reader reports each column's own metadata.
            for (int i = 0; i < FieldCount; i++)
                t.Rows.Add(GetName(i), i, -1, DBNull.Value, DBNull.Value, GetFieldType(i), true, false, false, false, false, false, GetName(i));
            return t;
        }

        public override void Close()
        {
            if (closed) return;
            closed = true;
            inner.Close();
            onClose?.Invoke();
        }
        protected override void Dispose(bool disposing)
        {
            if (disposing) Close();
            base.Dispose(disposing);
        }
    }

    public sealed class OracleDataAdapter : DbDataAdapter
    {
        public OracleDataAdapter() { }
        public OracleDataAdapter(OracleCommand selectCommand) { SelectCommand = selectCommand; }
        public OracleDataAdapter(string selectCommandText, OracleConnection selectConnection) { SelectCommand = new OracleCommand(selectCommandText, selectConnection); }

        /// <summary>
        /// Only SelectCommand is typed as OracleCommand here; the real adapter also gives
        /// InsertCommand, UpdateCommand and DeleteCommand that type.
        /// </summary>
        public new OracleCommand SelectCommand { get => (OracleCommand)base.SelectCommand; set => base.SelectCommand = value; }
    }
}
