// Stand-in for System.Data.OracleClient over PostgreSQL: OracleType, OracleLob, OracleParameter and
// OracleParameterCollection, with only the members the Back end calls. Values are handed to Npgsql
// by OracleCommand.
using System.Collections;
using System.Collections.Generic;
using System.Data.Common;
using System.Globalization;
using NpgsqlTypes;

namespace System.Data.OracleClient
{
    /// <summary>
    /// Only these five members of the real enumeration are declared.
    /// </summary>
    public enum OracleType
    {
        Clob = 4,
        Cursor = 5,
        DateTime = 6,
        Number = 13,
        VarChar = 22,
    }

    // A CLOB output: the text is read whole, so Value is the string.
    public sealed class OracleLob
    {
        internal OracleLob(object value) { Value = value; }
        /// <summary>
        /// The real OracleLob is a Stream that can also be read and written piecewise; this one
        /// offers only Value.
        /// </summary>
        public object Value { get; }
    }

    public sealed class OracleParameter : DbParameter
    {
        private string name = "";
        private object value;
        private bool typeSet;
        private OracleType type = OracleType.VarChar;
        internal OracleParameterCollection Owner;

        public OracleParameter() { }
        public OracleParameter(string name, OracleType oracleType) { ParameterName = name; OracleType = oracleType; }
        public OracleParameter(string name, OracleType oracleType, int size) : this(name, oracleType) { Size = size; }
        public OracleParameter(string name, object value) { ParameterName = name; Value = value; }

        public OracleType OracleType { get => type; set { type = value; typeSet = true; } }
        public override DbType DbType
        {
            get => type == OracleType.Number ? DbType.Decimal : type == OracleType.DateTime ? DbType.DateTime : DbType.AnsiString;
            // Int32, Int64 and Double fold into Number, and any DbType not listed becomes VarChar,
            // whereas the real class maps them to their own OracleType members.
            set => OracleType = value == DbType.DateTime || value == DbType.Date ? OracleType.DateTime
                : value == DbType.Decimal || value == DbType.Int32 || value == DbType.Int64 || value == DbType.Double ? OracleType.Number : OracleType.VarChar;
        }
        public override ParameterDirection Direction { get; set; } = ParameterDirection.Input;
        public override bool IsNullable { get; set; }
        public override string ParameterName { get => name; set => name = value ?? ""; }
        /// <summary>
        /// Size is stored, but ToNpgsql never passes it on, so unlike in the real provider it
        /// limits nothing.
        /// </summary>
        public override int Size { get; set; }
        public override string SourceColumn { get; set; } = "";
        public override bool SourceColumnNullMapping { get; set; }
        public override DataRowVersion SourceVersion { get; set; } = DataRowVersion.Current;
        public override object Value
        {
            get => value;
            set
            {
                this.value = value;
                if (typeSet || value == null || value is DBNull) return;
                type = value is DateTime ? OracleType.DateTime : value is string || value is char ? OracleType.VarChar
                    : Type.GetTypeCode(value.GetType()) >= TypeCode.SByte && Type.GetTypeCode(value.GetType()) <= TypeCode.Decimal ? OracleType.Number : OracleType.VarChar;
            }
        }
        public override void ResetDbType() { typeSet = false; type = OracleType.VarChar; }

        // The bind name without Oracle's ':' (some callers write it into the name).
        internal string BindName => name.TrimStart(':', '@');

        // Oracle reads the empty string as NULL.
        private static bool IsOracleNull(object v) => v == null || v is DBNull || (v is string s && s.Length == 0);

        // The value as Npgsql is to send it. Oracle reads the empty string as NULL and converts
        // text to the declared type, so this does too; text goes as 'unknown' so that PostgreSQL
        // types it from its place in the statement, as Oracle would convert it.
        internal void ToNpgsql(Npgsql.NpgsqlParameter p)
        {
            object v = value;
            if (IsOracleNull(v)) v = DBNull.Value;
            switch (type)
            {
                case OracleType.Number:
                    p.NpgsqlDbType = NpgsqlDbType.Numeric;
                    if (!(v is DBNull)) v = Convert.ToDecimal(v, CultureInfo.CurrentCulture);
                    break;
                case OracleType.DateTime:
                    p.NpgsqlDbType = NpgsqlDbType.Timestamp;
                    if (!(v is DBNull)) v = Convert.ToDateTime(v, CultureInfo.CurrentCulture);
                    break;
                default:
                    p.NpgsqlDbType = NpgsqlDbType.Unknown;
                    if (!(v is DBNull)) v = Convert.ToString(v, CultureInfo.CurrentCulture);
                    break;
            }
            p.Value = v;
        }

        // Takes a result value as Oracle would hand it back for the declared type.
        internal void FromResult(object v)
        {
            if (IsOracleNull(v)) { value = DBNull.Value; return; }
            switch (type)
            {
                case OracleType.Number: value = Convert.ToDecimal(v, CultureInfo.InvariantCulture); break;
                case OracleType.DateTime: value = Convert.ToDateTime(v, CultureInfo.InvariantCulture); break;
                case OracleType.Clob: value = new OracleLob(Convert.ToString(v, CultureInfo.InvariantCulture)); break;
                default: value = v is DateTime || v is string ? v : Convert.ToString(v, CultureInfo.InvariantCulture); break;
            }
        }
    }

    public sealed class OracleParameterCollection : DbParameterCollection
    {
        private readonly List<OracleParameter> items = new List<OracleParameter>();

        public OracleParameter Add(OracleParameter parameter)
        {
            if (parameter.Owner != null && parameter.Owner != this)
                throw new ArgumentException("The OracleParameter is already contained by another OracleParameterCollection.");
            parameter.Owner = this;
            items.Add(parameter);
            return parameter;
        }
        public OracleParameter AddWithValue(string parameterName, object value) => Add(new OracleParameter(parameterName, value));
        public new OracleParameter this[int index] { get => items[index]; set => items[index] = value; }
        public new OracleParameter this[string parameterName] { get => items[IndexOf(parameterName)]; set => items[IndexOf(parameterName)] = value; }
        internal List<OracleParameter> Items => items;

        public override int Add(object value) { Add((OracleParameter)value); return items.Count - 1; }
        public override void AddRange(Array values) { foreach (OracleParameter p in values) Add(p); }
        public override void Clear() { foreach (var p in items) p.Owner = null; items.Clear(); }
        public override bool Contains(object value) => items.Contains(value as OracleParameter);
        public override bool Contains(string value) => IndexOf(value) >= 0;
        public override void CopyTo(Array array, int index) => ((ICollection)items).CopyTo(array, index);
        public override int Count => items.Count;
        public override IEnumerator GetEnumerator() => items.GetEnumerator();
        public override int IndexOf(object value) => items.IndexOf(value as OracleParameter);
        public override int IndexOf(string parameterName)
        {
            string n = (parameterName ?? "").TrimStart(':', '@');
            return items.FindIndex(p => string.Equals(p.BindName, n, StringComparison.OrdinalIgnoreCase));
        }
        public override void Insert(int index, object value) { Add((OracleParameter)value); items.RemoveAt(items.Count - 1); items.Insert(index, (OracleParameter)value); }
        public override void Remove(object value) { var p = (OracleParameter)value; if (items.Remove(p)) p.Owner = null; }
        public override void RemoveAt(int index) { items[index].Owner = null; items.RemoveAt(index); }
        public override void RemoveAt(string parameterName) => RemoveAt(IndexOf(parameterName));
        public override object SyncRoot => ((ICollection)items).SyncRoot;
        protected override DbParameter GetParameter(int index) => items[index];
        protected override DbParameter GetParameter(string parameterName) => this[parameterName];
        protected override void SetParameter(int index, DbParameter value) => items[index] = (OracleParameter)value;
        protected override void SetParameter(string parameterName, DbParameter value) => items[IndexOf(parameterName)] = (OracleParameter)value;
    }
}
