// Stand-in for System.Data.OracleClient over PostgreSQL: OracleCommand, handing on to Npgsql.
// - CommandType.Text: the SQL stays as written; OracleSql.Rewrite turns the few Oracle-only forms
//   the Back end uses into PostgreSQL at execution time, and :name binds take the parameters of
//   that name.
// - CommandType.StoredProcedure: "SCHEMA.NAME" calls the PostgreSQL function of that name with
//   named arguments (Input/InputOutput parameters). Output/InputOutput parameters take the result
//   columns of the same name (case-insensitive); ReturnValue takes the column of its own name, else
//   the first column no other parameter took (a scalar function's result).
// - Oracle rolls back only the failing statement, not the transaction: inside a transaction each
//   statement runs under a savepoint that is rolled back when the statement fails.
using System.Collections.Generic;
using System.Data.Common;
using System.Linq;
using Npgsql;

namespace System.Data.OracleClient
{
    public sealed class OracleCommand : DbCommand
    {
        private const string Savepoint = "ora_stmt";
        private OracleConnection connection;
        private OracleTransaction transaction;
        private readonly OracleParameterCollection parameters = new OracleParameterCollection();

        public OracleCommand() { }
        public OracleCommand(string commandText, OracleConnection connection) { CommandText = commandText; this.connection = connection; }

        public override string CommandText { get; set; } = "";
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override int CommandTimeout { get; set; } = 30;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        public new OracleConnection Connection { get => connection; set => connection = value; }
        protected override DbConnection DbConnection { get => connection; set => connection = (OracleConnection)value; }
        public new OracleTransaction Transaction { get => transaction; set => transaction = value; }
        protected override DbTransaction DbTransaction { get => transaction; set => transaction = (OracleTransaction)value; }
        public new OracleParameterCollection Parameters => parameters;
        protected override DbParameterCollection DbParameterCollection => parameters;

        public override void Cancel() { }
        public override void Prepare() { }
        protected override DbParameter CreateDbParameter() => new OracleParameter();

        private NpgsqlTransaction Tx => (transaction ?? connection.ActiveTransaction)?.Inner;

        private NpgsqlCommand Build()
        {
            var cmd = new NpgsqlCommand { Connection = connection.Inner, Transaction = Tx, CommandTimeout = CommandTimeout };
            if (CommandType == CommandType.StoredProcedure)
            {
                var args = new List<string>();
                foreach (var p in parameters.Items.Where(p => p.Direction == ParameterDirection.Input || p.Direction == ParameterDirection.InputOutput))
                {
                    var np = new NpgsqlParameter { ParameterName = "p" + args.Count };
                    p.ToNpgsql(np);
                    cmd.Parameters.Add(np);
                    args.Add("\"" + p.BindName.ToLowerInvariant() + "\" => @" + np.ParameterName);
                }
                cmd.CommandText = "SELECT * FROM " + CommandText + "(" + string.Join(", ", args) + ")";
            }
            else
            {
                cmd.CommandText = OracleSql.Rewrite(CommandText);
                foreach (var p in parameters.Items)
                {
                    var np = new NpgsqlParameter { ParameterName = p.BindName };
                    p.ToNpgsql(np);
                    cmd.Parameters.Add(np);
                }
            }
            return cmd;
        }

        // Runs one statement under the savepoint when a transaction is open.
        private T Guarded<T>(Func<NpgsqlTransaction, T> run)
        {
            var tx = Tx;
            tx?.Save(Savepoint);
            try { return run(tx); }
            catch { tx?.Rollback(Savepoint); throw; }
        }

        public override int ExecuteNonQuery() => Guarded(tx =>
        {
            int n;
            // A ref cursor lives only as long as its transaction: one is opened for the call if none is.
            var own = tx == null && parameters.Items.Any(p => p.OracleType == OracleType.Cursor) ? connection.Inner.BeginTransaction() : null;
            using (var cmd = Build())
            {
                var outputs = parameters.Items.Where(p => p.Direction != ParameterDirection.Input).ToList();
                if (CommandType != CommandType.StoredProcedure || outputs.Count == 0) n = cmd.ExecuteNonQuery();
                else
                {
                    using (var r = cmd.ExecuteReader())
                    {
                        bool row = r.Read();
                        var names = Enumerable.Range(0, r.FieldCount).Select(r.GetName).ToList();
                        var taken = new HashSet<int>();
                        int Column(OracleParameter p) => names.FindIndex(c => string.Equals(c, p.BindName, StringComparison.OrdinalIgnoreCase));
                        foreach (var p in outputs.Where(p => p.Direction != ParameterDirection.ReturnValue))
                        {
                            int i = Column(p);
                            if (i >= 0) taken.Add(i);
                            p.FromResult(row && i >= 0 ? r.GetValue(i) : DBNull.Value);
                        }
                        foreach (var p in outputs.Where(p => p.Direction == ParameterDirection.ReturnValue))
                        {
                            int i = Column(p);
                            if (i < 0) i = Enumerable.Range(0, names.Count).Where(c => !taken.Contains(c)).DefaultIfEmpty(-1).First();
                            p.FromResult(row && i >= 0 ? r.GetValue(i) : DBNull.Value);
                        }
                    }
                    foreach (var p in outputs.Where(p => p.OracleType == OracleType.Cursor && p.Value is string))
                    {
                        var rows = new DataTable();
                        using (var fetch = new NpgsqlCommand("FETCH ALL IN \"" + p.Value + "\"", connection.Inner))
                        using (var fr = fetch.ExecuteReader()) rows.Load(fr);
                        p.Value = new OracleDataReader(rows.CreateDataReader(), null);
                    }
                    n = -1;
                }
            }
            own?.Commit();
            tx?.Release(Savepoint);
            return n;
        });

        public new OracleDataReader ExecuteReader() => ExecuteReader(CommandBehavior.Default);
        public new OracleDataReader ExecuteReader(CommandBehavior behavior) => (OracleDataReader)ExecuteDbDataReader(behavior);
        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) => Guarded(tx =>
        {
            var cmd = Build();
            var r = cmd.ExecuteReader(behavior & ~CommandBehavior.SequentialAccess);
            return new OracleDataReader(r, () =>
            {
                cmd.Dispose();
                if (tx?.Connection == null) return;
                try { tx.Release(Savepoint); }
                catch (PostgresException) { tx.Rollback(Savepoint); }   // a row failed while being read
            });
        });

        public override object ExecuteScalar()
        {
            using (var r = ExecuteReader()) return r.Read() ? r.GetValue(0) : null;
        }
    }
}
