// Stand-in for Oracle Objects for OLE (OO4O, COM, used late-bound): OraSession, OraDatabase,
// OraParameters, OraDynaset and object types, only the members DbUtility calls, handing on to the
// System.Data.OracleClient stand-in (PostgreSQL).
// - OraDatabase.ExecuteSQL runs the PL/SQL blocks the code builds, "Begin NAME(:a,:b); End;" and
//   "declare x T; Begin :x := NAME(:a,:b); end;", as a call of the PostgreSQL function NAME with
//   the input binds as its arguments in the order written (PL/SQL passes them by position; the
//   function's further parameters take their defaults); output binds (IOType 2) take the
//   function's result column of the same name, else the one at their place among the outputs,
//   the ":x :=" bind its column "x" or its value. A date, or text bound as a date (ServerType 12,
//   read in the current culture as OO4O converts it), goes as a timestamp, other values as
//   text that PostgreSQL converts to the parameter's type (as Oracle converts a bind); an object
//   bind (ServerType 108 with an object name) is a PostgreSQL composite type passed and returned
//   as its attributes; a cursor output (ServerType 102) comes back as an ADODB.Recordset.
// - "BEGIN EXECUTE IMMEDIATE <text> INTO :x USING …; end;" runs the one query the text gives; an
//   object table is a PostgreSQL typed table, and a REF comes back as the object it points to.
// - Object types are OraObject (attributes by name); INS.REFERENCE_TYP is ReferenceTyp, whose
//   attributes the code reads as properties.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.OracleClient;
using System.Globalization;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Web.Script.Serialization;

namespace OracleInProcServer
{
    public class OraSession
    {
        private string connectionString;

        // connect is "user/password"; databaseName is the TNS alias.
        public void CreateDatabasePool(int minimum, int maximum, int timeout, string databaseName, string connect, int options)
        {
            string[] up = connect.Split('/');
            connectionString = "User ID=" + up[0] + ";Password=" + up[1] + ";Data Source=" + databaseName + ";max pool size=" + maximum;
        }

        public OraDatabase GetDatabaseFromPool(int timeout) => new OraDatabase(connectionString);
    }

    public class OraConnection { }

    public class OraDatabase
    {
        private static readonly Regex Block = new Regex(
            @"^\s*(?:declare\s+\w+\s+\w+\s*;\s*)?begin\s+(?::(?<target>\w+)\s*:=\s*)?(?<name>[\w$#.]+)\s*\((?<args>[^)]*)\)\s*;\s*end\s*;\s*$",
            RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private static readonly Regex Immediate = new Regex(
            @"^\s*begin\s+execute\s+immediate\s+(?<text>.+?)\s+into\s+:(?<into>\w+)\s+using\s+(?<using>[^;]+?)\s*;\s*end\s*;\s*$",
            RegexOptions.IgnoreCase | RegexOptions.Singleline);
        private readonly OracleConnection connection;
        private OracleTransaction transaction;

        public OraDatabase(string connectionString)
        {
            connection = new OracleConnection(connectionString);
            connection.Open();
        }

        public OraParameters Parameters { get; } = new OraParameters();
        public OraConnection Connection { get; } = new OraConnection();

        public void BeginTrans() => transaction = connection.BeginTransaction();
        public void CommitTrans() { transaction.Commit(); transaction = null; }
        public void Rollback() { transaction.Rollback(); transaction = null; }
        public void Close() => connection.Close();

        public OraObject CreateOraObject(string typeName) => OraObject.Create(typeName, null);
        public OraObject CreateOraObject(string typeName, string tableName) => OraObject.Create(typeName, null);

        public OraDynaset CreateDynaset(string sql, int options)
        {
            var table = new DataTable();
            using (var cmd = new OracleCommand(sql, connection) { Transaction = transaction })
            {
                foreach (OraParameter p in Parameters)
                    if (Regex.IsMatch(sql, ":" + Regex.Escape(p.Name) + @"\b", RegexOptions.IgnoreCase)) cmd.Parameters.Add(new OracleParameter(p.Name, p.Value));
                new OracleDataAdapter(cmd).Fill(table);
            }
            return new OraDynaset(table);
        }

        public int ExecuteSQL(string sql)
        {
            Match im = Immediate.Match(sql);
            if (im.Success) return ExecuteImmediate(im);
            Match m = Block.Match(sql);
            if (!m.Success) throw new NotSupportedException("OO4O stand-in: not a call block: " + sql);
            var binds = m.Groups["args"].Value.Split(',').Select(a => a.Trim()).Where(a => a.StartsWith(":")).Select(a => Parameters[a.Substring(1)]).ToList();
            var args = new List<string>();
            var cmd = new OracleCommand("", connection);
            foreach (var p in binds.Where(p => p.IOType != 2))
            {
                string bind = "p" + args.Count;
                if (p.ServerType == 108 && !string.IsNullOrEmpty(p.ObjectName))
                {
                    args.Add("json_populate_record(NULL::" + p.ObjectName + ", CAST(:" + bind + " AS json))");
                    cmd.Parameters.Add(new OracleParameter(bind, p.Value is OraObject o ? o.ToJson() : (object)DBNull.Value));
                }
                else
                {
                    args.Add(":" + bind);
                    cmd.Parameters.Add(p.Value is DateTime || (p.ServerType == 12 && p.Value is string s && s.Length > 0)
                        ? new OracleParameter(bind, OracleType.DateTime) { Value = p.Value }
                        : new OracleParameter(bind, OracleType.VarChar) { Value = p.Value is DBNull || p.Value == null ? (object)DBNull.Value : Convert.ToString(p.Value, CultureInfo.InvariantCulture) });
                }
            }
            cmd.CommandText = "SELECT json_build_array(t)::text FROM " + m.Groups["name"].Value + "(" + string.Join(", ", args) + ") t";
            var own = transaction == null ? connection.BeginTransaction() : null;
            cmd.Transaction = transaction ?? own;
            try
            {
                // The result as a one-element array (Mono's JavaScriptSerializer reads no bare value).
                object json = ((object[])new JavaScriptSerializer().DeserializeObject(cmd.ExecuteScalar() as string ?? "[null]"))[0];
                var row = json as Dictionary<string, object>;
                var outputs = binds.Where(p => p.IOType != 1).ToList();
                var taken = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
                for (int i = 0; i < outputs.Count; i++)
                {
                    var p = outputs[i];
                    string key = row?.Keys.FirstOrDefault(k => string.Equals(k, p.Name, StringComparison.OrdinalIgnoreCase))
                                 ?? (outputs.Count > 1 ? row?.Keys.ElementAtOrDefault(i) : null);
                    if (key != null) { taken.Add(key); p.Value = FromJson(row[key], p, cmd.Transaction); }
                    else if (outputs.Count == 1 && !m.Groups["target"].Success) p.Value = FromJson(json, p, cmd.Transaction);
                }
                if (m.Groups["target"].Success)
                {
                    var p = Parameters[m.Groups["target"].Value];
                    string key = row?.Keys.FirstOrDefault(k => string.Equals(k, p.Name, StringComparison.OrdinalIgnoreCase))
                                 ?? row?.Keys.FirstOrDefault(k => !taken.Contains(k));
                    p.Value = FromJson(row == null ? json : key == null ? null : row[key], p, cmd.Transaction);
                }
                own?.Commit();
            }
            catch { own?.Rollback(); throw; }
            return 0;
        }

        // "BEGIN EXECUTE IMMEDIATE <text> INTO :x USING :a, :b; end;" with one query: the database
        // evaluates the text (its binds by name), the query's binds take the USING binds in the
        // order they appear, and :x its one value. Object tables are typed tables: the query's
        // REF(c) of its FROM alias c comes back as the row's object, and c.attr.field is read as
        // (c.attr).field.
        private int ExecuteImmediate(Match m)
        {
            string text = m.Groups["text"].Value, query;
            using (var cmd = new OracleCommand("SELECT " + text, connection) { Transaction = transaction })
            {
                foreach (OraParameter p in Parameters)
                    if (Regex.IsMatch(text, ":" + Regex.Escape(p.Name) + @"\b", RegexOptions.IgnoreCase)) cmd.Parameters.Add(new OracleParameter(p.Name, p.Value));
                query = (string)cmd.ExecuteScalar();
            }
            string alias = Regex.Match(query, @"\bfrom\s+[\w$#.]+\s+(\w+)", RegexOptions.IgnoreCase).Groups[1].Value;
            query = Regex.Replace(query, @"\bref\s*\(\s*(\w+)\s*\)", "to_json($1)::text", RegexOptions.IgnoreCase);
            query = Regex.Replace(query, @"\b(\w+)\.(\w+)\.(\w+)\b", x => string.Equals(x.Groups[1].Value, alias, StringComparison.OrdinalIgnoreCase)
                ? "(" + x.Groups[1].Value + "." + x.Groups[2].Value + ")." + x.Groups[3].Value : x.Value);
            var values = m.Groups["using"].Value.Split(',').Select(a => Parameters[a.Trim().TrimStart(':')].Value).ToList();
            var run = new OracleCommand("", connection) { Transaction = transaction };
            run.CommandText = Regex.Replace(query, @"(?<![:\w]):\w+", x =>
            {
                object v = values[run.Parameters.Count];
                string bind = "b" + run.Parameters.Count;
                run.Parameters.Add(new OracleParameter(bind, OracleType.VarChar) { Value = v is DBNull ? v : Convert.ToString(v, CultureInfo.InvariantCulture) });
                return ":" + bind;
            });
            var into = Parameters[m.Groups["into"].Value];
            using (var r = run.ExecuteReader())
            {
                if (!r.Read()) throw new InvalidOperationException("ORA-01403: no data found");
                object v = r.GetValue(0);
                into.Value = v is string json && (into.ServerType == 108 || into.ServerType == 110)
                    ? OraObject.FromJson(new JavaScriptSerializer().DeserializeObject(json), into.ObjectName, false) : v;
            }
            return 0;
        }

        private object FromJson(object v, OraParameter p, OracleTransaction tx)
        {
            if (p.ServerType == 102 && v is string cursor)
            {
                var table = new DataTable();
                using (var fetch = new OracleCommand("FETCH ALL IN \"" + cursor + "\"", connection) { Transaction = tx })
                    new OracleDataAdapter(fetch).Fill(table);
                return new ADODB.Recordset(table);
            }
            return OraObject.FromJson(v, p.ServerType == 108 ? p.ObjectName : null, p.ServerType == 12);
        }
    }

    public class OraParameter
    {
        public string Name { get; set; }
        public object Value { get; set; }
        public int IOType { get; set; }
        public int ServerType { get; set; }
        public string ObjectName { get; set; }
        public int MinimumSize { get; set; }
    }

    public class OraParameters : IEnumerable
    {
        private readonly List<OraParameter> items = new List<OraParameter>();
        public int Count => items.Count;

        public void Add(string name, object value, int ioType) => Add(name, value, ioType, 0, null);
        public void Add(string name, object value, int ioType, int serverType) => Add(name, value, ioType, serverType, null);
        public void Add(string name, object value, int ioType, int serverType, string objectName)
        {
            if (IndexOf(name) >= 0) throw new InvalidOperationException("OIP-04150: duplicate parameter name " + name);
            items.Add(new OraParameter { Name = name, Value = value, IOType = ioType, ServerType = serverType, ObjectName = objectName });
        }

        public OraParameter this[object index] => index is string name ? items[Found(name)] : items[Convert.ToInt32(index)];
        public void Remove(object index) => items.RemoveAt(index is string name ? Found(name) : Convert.ToInt32(index));
        public IEnumerator GetEnumerator() => items.ToList().GetEnumerator();

        private int IndexOf(string name) => items.FindIndex(p => string.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase));
        private int Found(string name)
        {
            int i = IndexOf(name);
            if (i < 0) throw new IndexOutOfRangeException("OIP-04118: no parameter " + name);
            return i;
        }
    }

    public class OraField
    {
        internal OraField(object value) { Value = value; }
        public object Value { get; }
    }

    public class OraFields
    {
        private readonly OraDynaset owner;
        internal OraFields(OraDynaset owner) { this.owner = owner; }
        public int Count => owner.Table.Columns.Count;
        public OraField this[object index] => new OraField(index is string name ? owner.Table.Rows[owner.Position][name] : owner.Table.Rows[owner.Position][Convert.ToInt32(index)]);
    }

    public class OraDynaset
    {
        internal readonly DataTable Table; internal int Position;
        internal OraDynaset(DataTable table) { Table = table; Fields = new OraFields(this); }
        public OraFields Fields { get; }
        public bool EOF => Position >= Table.Rows.Count;
        public void MoveNext() => Position++;
    }

    // An instance of a database object type: attributes by name (obj("ATTR")).
    public class OraObject
    {
        protected readonly Dictionary<string, object> Attributes = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
        public string TypeName { get; }
        protected OraObject(string typeName) { TypeName = typeName; }

        public object this[string name] { get => Attributes.TryGetValue(name, out var v) ? v : DBNull.Value; set => Attributes[name] = value; }

        internal static OraObject Create(string typeName, Dictionary<string, object> values)
        {
            var o = string.Equals(typeName, "INS.REFERENCE_TYP", StringComparison.OrdinalIgnoreCase) ? new ReferenceTyp() : new OraObject(typeName);
            if (values != null) foreach (var kv in values) o.Attributes[kv.Key] = FromJson(kv.Value, null, false);
            return o;
        }

        internal static object FromJson(object v, string typeName, bool isDate)
        {
            switch (v)
            {
                case null: return DBNull.Value;
                case Dictionary<string, object> d: return Create(typeName, d);
                case object[] a: return a.Select(x => FromJson(x, null, false)).ToArray();
                case int i: return (decimal)i;
                case long l: return (decimal)l;
                case double f: return (decimal)f;
                case string s when isDate || Regex.IsMatch(s, @"^\d{4}-\d\d-\d\dT\d\d:\d\d:\d\d(\.\d+)?$"):
                    return DateTime.Parse(s, CultureInfo.InvariantCulture);
                default: return v;
            }
        }

        internal string ToJson()
        {
            var sb = new StringBuilder("{");
            foreach (var kv in Attributes)
            {
                if (sb.Length > 1) sb.Append(',');
                sb.Append(Quote(kv.Key.ToLowerInvariant())).Append(':');
                object v = kv.Value;
                if (v == null || v is DBNull) sb.Append("null");
                else if (v is DateTime dt) sb.Append(Quote(dt.ToString("yyyy-MM-ddTHH:mm:ss", CultureInfo.InvariantCulture)));
                else if (v is string || v is char) sb.Append(Quote(v.ToString()));
                else sb.Append(Convert.ToString(v, CultureInfo.InvariantCulture));
            }
            return sb.Append('}').ToString();
        }

        private static string Quote(string s) => new JavaScriptSerializer().Serialize(s);
    }

    // INS.REFERENCE_TYP: the transaction reference the code passes between its calls.
    public class ReferenceTyp : OraObject
    {
        internal ReferenceTyp() : base("INS.REFERENCE_TYP") { }
        public object REFERENCE_NUM { get => this["REFERENCE_NUM"]; set => this["REFERENCE_NUM"] = value; }
        public object REFERENCE_DATE { get => this["REFERENCE_DATE"]; set => this["REFERENCE_DATE"] = value; }
        public object CNFGTR_STATUS { get => this["CNFGTR_STATUS"]; set => this["CNFGTR_STATUS"] = value; }
    }
}
