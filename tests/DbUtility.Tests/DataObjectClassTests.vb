Imports System.Data.OracleClient
Imports DbUtility
Imports Xunit

' Data access, record locks and the transaction audit log, through DataObjectClass on the
' PostgreSQL stand-in.
Public Class DataObjectClassTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' The size of 4000 is given to every parameter. The value is set only when one is passed, so
    ''' output parameters start without a value.
    ''' </summary>
    Private Function Param(ByVal name As String, ByVal type As OracleType, ByVal direction As ParameterDirection, Optional ByVal value As Object = Nothing) As OracleParameter
        Dim p As New OracleParameter(name, type, 4000)
        p.Direction = direction
        If value IsNot Nothing Then p.Value = value
        Return p
    End Function

    <Fact>
    Public Sub QueriesReadAndWriteWithEveryBindForm()
        Dim db As New DataObjectClass()
        ' The empty string bound for name reads back as DBNull in the next query.
        Assert.Equal(1, db.ExecuteSQL("insert into t_dbu_item values (:id, :name, sysdate)", New IDataParameter() {New OracleParameter("id", 10), New OracleParameter("name", "")}))
        Assert.Equal(1, db.RowsAffected)
        Assert.Equal(DBNull.Value, db.getSQLDataRow("select name, created from t_dbu_item where id = 10")("NAME"))
        ' Ids below 10 are the three rows already in the table, so the row inserted with id 10 is
        ' left out.
        Assert.Equal(3, db.getSQLDataTable("select * from t_dbu_item where id < 10").Rows.Count)
        Assert.Equal("two", db.getSQLDataTable("select name from t_dbu_item where id = :id", New IDataParameter() {New OracleParameter("id", 2)}).Rows(0)("NAME"))
        Dim binds As New List(Of KeyValuePair(Of String, String)) From {New KeyValuePair(Of String, String)("pName", "three")}
        ' The binds can be name and value string pairs. The numeric id comes back as a Decimal.
        Assert.Equal(3D, db.getSQLDataTable("select id from t_dbu_item where name = :pName", binds).Rows(0)(0))
        Assert.Equal(2, db.GetSqlDataTableWithParam("select * from t_dbu_item where id between :a and :b", New IDataParameter() {New OracleParameter("a", 2), New OracleParameter("b", 3)}).Rows.Count)
        Assert.Equal("one", db.GetSQLDataRowWithParam("select name from t_dbu_item where id = :id", New IDataParameter() {New OracleParameter("id", 1)})("NAME"))
        ' When no row matches, GetSQLDataRowWithParam returns Nothing rather than an empty row.
        Assert.Null(db.GetSQLDataRowWithParam("select name from t_dbu_item where id = :id", New IDataParameter() {New OracleParameter("id", 99)}))
        ' Deleting row 10 lets the test insert it again on the next run.
        Assert.Equal(1, db.ExecuteSQL("delete t_dbu_item where id = 10"))
    End Sub

    <Fact>
    Public Sub ProceduresReturnOutputsInParameterOrder()
        Dim db As New DataObjectClass()
        Dim result As ArrayList = db.getProcArrayList("INS.T_DBU_OUTPUTS", New IDataParameter() {
            Param("P_ID", OracleType.Number, ParameterDirection.Input, 2),
            Param("IO_TEXT", OracleType.VarChar, ParameterDirection.InputOutput, "hi"),
            Param("O_NAME", OracleType.VarChar, ParameterDirection.Output),
            Param("O_CLOB", OracleType.Clob, ParameterDirection.Output),
            Param("O_NONE", OracleType.VarChar, ParameterDirection.Output)})
        ' Only non-input parameters are returned, in declaration order. The InputOutput "hi" comes
        ' back as "hi!". The CLOB holds 5000 characters, beyond the 4000 size given. O_NONE reads
        ' back as "NA".
        Assert.Equal(New Object() {"hi!", "two", New String("x"c, 5000), "NA"}, result.ToArray())
        Dim count As ArrayList = db.getProcArrayList("INS.T_DBU_COUNT", New IDataParameter() {
            Param("P_MIN", OracleType.Number, ParameterDirection.Input, 2), Param("RESULT", OracleType.Number, ParameterDirection.ReturnValue)})
        ' A ReturnValue parameter comes back as the string "2", not a number.
        Assert.Equal("2", count(0))
        ' With P_MIN 2, two of the three rows are returned. Without parameters all three are, and
        ' getProcDataRow gives the first, "one".
        Assert.Equal(2, db.getProcDataTable("INS.T_DBU_ITEMS", New IDataParameter() {Param("P_MIN", OracleType.Number, ParameterDirection.Input, 2)}).Rows.Count)
        Assert.Equal(3, db.getProcDataTableNoParam("INS.T_DBU_ITEMS").Rows.Count)
        Assert.Equal("one", db.getProcDataRow("INS.T_DBU_ITEMS")("NAME"))
        ' The cursor output is declared before the input. The table is filled from that cursor,
        ' and with P_MIN 3 its first row is "three".
        Dim cursor As DataTable = db.GetDataTableFromSQLCursor("INS.T_DBU_CURSOR", New IDataParameter() {
            Param("O_CUR", OracleType.Cursor, ParameterDirection.Output), Param("P_MIN", OracleType.Number, ParameterDirection.Input, 3)})
        Assert.Equal("three", cursor.Rows(0)("NAME"))
    End Sub

    <Fact>
    Public Sub BadStatementSetsErrorMessage()
        ' Bad statements throw nothing. getSQLDataTable returns Nothing, ExecuteSQL returns 0, and
        ' each sets ErrorMessage.
        Dim db As New DataObjectClass()
        Assert.Null(db.getSQLDataTable("select * from no_such_table"))
        Assert.StartsWith("Message :", db.ErrorMessage)
        Assert.Equal(0, db.ExecuteSQL("update no_such_table set a = 1"))
        Assert.StartsWith("Message :", db.ErrorMessage)
    End Sub

    <Fact>
    Public Sub CommitKeepsAndRollbackDropsTheWrites()
        Dim db As New DataObjectClass()
        db.BeginTransaction()
        db.ExecuteSQL("insert into t_dbu_item values (20, 'kept', sysdate)")
        ' The failing insert does not undo the earlier one, and the commit still keeps row 20.
        db.ExecuteSQL("insert into no_such_table values (1)")
        db.CommitTransaction()
        db.BeginTransaction()
        db.ExecuteSQL("insert into t_dbu_item values (21, 'dropped', sysdate)")
        db.RollBackTransaction()
        ' Only row 20 survives; row 21 went with the rollback. The delete afterwards lets the next
        ' run insert row 20 again.
        Assert.Equal(1, db.getSQLDataTable("select * from t_dbu_item where id in (20, 21)").Rows.Count)
        db.ExecuteSQL("delete from t_dbu_item where id = 20")
    End Sub

    <Fact>
    Public Sub SecondHolderOfALockIsRefusedUntilItIsReleased()
        Dim first As New DataObjectClass(), second As New DataObjectClass()
        ' BeginTransaction with a key returns a positive number when the lock is taken, and -1 for
        ' a second object while the first holds it.
        Dim seq As Decimal = first.BeginTransaction("POLICY,42")
        Assert.True(seq > 0)
        Assert.Equal(-1D, second.BeginTransaction("POLICY,42"))
        ' Once the first object commits, the second can take the same key.
        first.CommitTransaction()
        Dim seqSecond As Decimal = second.BeginTransaction("POLICY,42")
        Assert.True(seqSecond > 0)
        second.RollBackTransaction()

        Dim holder As New DataObjectClass(), other As New DataObjectClass()
        ' A lock taken by InitiateTransaction is refused to others until UnLockTransaction, which
        ' returns True.
        Assert.True(holder.InitiateTransaction("QUOTE,7") > 0)
        Assert.Equal(-1D, other.InitiateTransaction("QUOTE,7"))
        Assert.True(holder.UnLockTransaction("QUOTE,7"))
        Assert.True(other.InitiateTransaction("QUOTE,7") > 0)
        Assert.True(other.UnLockTransaction("QUOTE,7"))
    End Sub

    <Fact>
    Public Sub TransactionLogIsWrittenOnlyInsideATransaction()
        Dim session As New Dictionary(Of String, String) From {{"SessionId", "501"}, {"TransactionID", "9001"}, {"TransactionTime", "15/12/2026 10:30:00"}, {"AppUserID", "u1"}, {"ModuleName", "uw"}, {"ProductName", "motor"}}
        Dim db As New DataObjectClass()
        ' Outside a transaction, MaintainTransactionLog returns False and writes nothing.
        Assert.False(db.MaintainTransactionLog(session))
        db.BeginTransaction()
        Assert.True(db.MaintainTransactionLog(session))
        db.CommitTransaction()
        Dim row As DataRow = db.getSQLDataRow("select txt_trans_type, num_trans_type, to_char(dat_trans_date, 'dd/mm/yyyy hh24:mi') d from cnfgtr_trans_audit_log where num_transaction_id = 9001")
        ' The type text is the module and product in upper case, each followed by "--". The number
        ' is 0, and the date is read as day/month from TransactionTime.
        Assert.Equal("UW--MOTOR--", row("TXT_TRANS_TYPE"))
        Assert.Equal(0D, row("NUM_TRANS_TYPE"))
        Assert.Equal("15/12/2026 10:30", row("D"))
        ' The row is removed so transaction 9001 is logged afresh on the next run.
        db.ExecuteSQL("delete from cnfgtr_trans_audit_log where num_transaction_id = 9001")
    End Sub
End Class
