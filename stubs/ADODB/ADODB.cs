// Stand-in for the ADODB COM interop assembly (ADO over Oracle's OLE DB provider): only the
// members DbUtility calls, handing on to the System.Data.OracleClient stand-in (PostgreSQL).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.OracleClient;
using System.Linq;

namespace ADODB
{
    public enum CursorTypeEnum { adOpenForwardOnly = 0, adOpenKeyset = 1, adOpenDynamic = 2, adOpenStatic = 3 }
    public enum CursorLocationEnum { adUseServer = 2, adUseClient = 3 }
    public enum LockTypeEnum { adLockReadOnly = 1, adLockPessimistic = 2, adLockOptimistic = 3, adLockBatchOptimistic = 4 }
    public enum CommandTypeEnum { adCmdText = 1, adCmdTable = 2, adCmdStoredProc = 4 }

    public class Error
    {
        public int Number { get; set; }
        public string Description { get; set; }
        public string Source { get; set; }
    }

    public class Errors : IEnumerable
    {
        private readonly List<Error> items = new List<Error>();
        public int Count => items.Count;
        public void Clear() => items.Clear();
        /// <summary>
        /// Every error gets the same fixed Number, while ADO records each provider error with its
        /// own number.
        /// </summary>
        internal void Add(Exception ex) => items.Add(new Error { Number = unchecked((int)0x80004005), Description = ex.Message, Source = ex.Source });
        public IEnumerator GetEnumerator() => items.GetEnumerator();
    }

    public class Connection
    {
        public int ConnectionTimeout { get; set; }
        public Errors Errors { get; } = new Errors();
        internal OracleConnection Inner;

        // ADO's "Provider=..." key means nothing to the client underneath; the rest is passed on.
        public void Open(string ConnectionString)
        {
            try
            {
                var parts = ConnectionString.Split(';').Where(p => !p.Trim().StartsWith("Provider", StringComparison.OrdinalIgnoreCase));
                Inner = new OracleConnection(string.Join(";", parts));
                Inner.Open();
            }
            catch (Exception ex) { Errors.Add(ex); throw; }
        }
    }

    public class Command
    {
        /// <summary>
        /// This value is stored but never passed on, while ADO applies it to Execute.
        /// </summary>
        public int CommandTimeout { get; set; }
        public CommandTypeEnum CommandType { get; set; }
        public string CommandText { get; set; }
        public Connection ActiveConnection { get; set; }

        public Recordset Execute()
        {
            try
            {
                var table = new DataTable();
                using (var cmd = new OracleCommand(CommandText, ActiveConnection.Inner))
                {
                    if (CommandType == CommandTypeEnum.adCmdStoredProc) cmd.CommandType = System.Data.CommandType.StoredProcedure;
                    new OracleDataAdapter(cmd).Fill(table);
                }
                return new Recordset(table);
            }
            catch (Exception ex) { ActiveConnection.Errors.Add(ex); throw; }
        }
    }

    public class Field
    {
        private readonly Recordset owner; private readonly int index;
        internal Field(Recordset owner, int index) { this.owner = owner; this.index = index; }
        public object Value => owner.Table.Rows[owner.Position][index];
    }

    public class Fields
    {
        private readonly Recordset owner;
        internal Fields(Recordset owner) { this.owner = owner; }
        public int Count => owner.Table.Columns.Count;
        public Field this[int index] => new Field(owner, index);
    }

    public class Recordset
    {
        internal DataTable Table; internal int Position;
        public Recordset() : this(new DataTable()) { }
        public Recordset(DataTable table) { Table = table; Fields = new Fields(this); }
        public CursorTypeEnum CursorType { get; set; }
        public CursorLocationEnum CursorLocation { get; set; }
        public LockTypeEnum LockType { get; set; }
        public Fields Fields { get; }
        public bool EOF => Position >= Table.Rows.Count;
        /// <summary>
        /// This moves past the end without complaint, while ADO raises an error when MoveNext is
        /// called with EOF already true.
        /// </summary>
        public void MoveNext() => Position++;
    }
}
