// Stand-in for System.Data.OracleClient over PostgreSQL: OracleConnection and OracleTransaction,
// handing on to Npgsql. The connection string stays as the code writes it
// ("User ID=ins;Password=...;Data Source=conf;max pool size=100"): User ID is the PostgreSQL role,
// Password its password, Data Source the database, max pool size the pool. Host and port come from
// the environment variables ORA_PG_HOST (default 127.0.0.1) and ORA_PG_PORT (default 55432).
using System.Data.Common;
using Npgsql;

namespace System.Data.OracleClient
{
    public sealed class OracleConnection : DbConnection
    {
        private string connectionString = "";
        internal NpgsqlConnection Inner;
        internal OracleTransaction ActiveTransaction;

        public OracleConnection() { }
        public OracleConnection(string connectionString) { ConnectionString = connectionString; }

        public override string ConnectionString
        {
            get => connectionString;
            // Setting the string while the connection is open is not refused here, and a new inner
            // connection replaces the old one; System.Data.OracleClient throws
            // InvalidOperationException instead.
            set { connectionString = value ?? ""; Inner = new NpgsqlConnection(ToNpgsql(connectionString)); }
        }

        // Unknown keys (Persist Security Info, Unicode, ...) are ignored.
        internal static string ToNpgsql(string oracle)
        {
            var given = new DbConnectionStringBuilder { ConnectionString = oracle };
            var pg = new NpgsqlConnectionStringBuilder
            {
                Host = Environment.GetEnvironmentVariable("ORA_PG_HOST") ?? "127.0.0.1",
                Port = int.Parse(Environment.GetEnvironmentVariable("ORA_PG_PORT") ?? "55432"),
            };
            foreach (string key in given.Keys)
            {
                string value = Convert.ToString(given[key]);
                // Only these four keys have any effect, whereas System.Data.OracleClient throws
                // ArgumentException for a keyword it does not support.
                switch (key.ToLowerInvariant())
                {
                    case "user id": pg.Username = value; break;
                    case "password": pg.Password = value; break;
                    case "data source": pg.Database = value; break;
                    case "max pool size": pg.MaxPoolSize = int.Parse(value); break;
                }
            }
            return pg.ConnectionString;
        }

        public override string Database => Inner.Database;
        public override string DataSource => Inner.Database;
        /// <summary>
        /// This reports the PostgreSQL server's version string, not an Oracle release.
        /// </summary>
        public override string ServerVersion => Inner.ServerVersion;
        public override ConnectionState State => Inner.State;

        public override void Open() => Inner.Open();
        public override void Close() { ActiveTransaction = null; Inner.Close(); }
        public override void ChangeDatabase(string databaseName) => throw new NotSupportedException();

        public new OracleTransaction BeginTransaction() => BeginTransaction(IsolationLevel.ReadCommitted);
        public new OracleTransaction BeginTransaction(IsolationLevel il) => (OracleTransaction)BeginDbTransaction(il);
        protected override DbTransaction BeginDbTransaction(IsolationLevel il)
            => ActiveTransaction = new OracleTransaction(this, Inner.BeginTransaction(il == IsolationLevel.Unspecified ? IsolationLevel.ReadCommitted : il));

        public new OracleCommand CreateCommand() => new OracleCommand("", this);
        protected override DbCommand CreateDbCommand() => CreateCommand();

        protected override void Dispose(bool disposing)
        {
            if (disposing) { ActiveTransaction = null; Inner?.Dispose(); }
            base.Dispose(disposing);
        }
    }

    public sealed class OracleTransaction : DbTransaction
    {
        private readonly OracleConnection connection;
        internal NpgsqlTransaction Inner;

        internal OracleTransaction(OracleConnection connection, NpgsqlTransaction inner) { this.connection = connection; Inner = inner; }

        public new OracleConnection Connection => connection;
        protected override DbConnection DbConnection => connection;
        public override IsolationLevel IsolationLevel => Inner.IsolationLevel;

        public override void Commit() { Inner.Commit(); Done(); }
        public override void Rollback() { Inner.Rollback(); Done(); }
        private void Done() { if (connection.ActiveTransaction == this) connection.ActiveTransaction = null; }

        protected override void Dispose(bool disposing)
        {
            if (disposing) { Done(); Inner.Dispose(); }
            base.Dispose(disposing);
        }
    }
}
