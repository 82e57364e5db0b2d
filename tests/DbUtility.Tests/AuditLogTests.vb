Imports DbUtility
Imports Xunit

' Audit and rule logging through dbutil on the PostgreSQL stand-in.
Public Class AuditLogTests
    Implements IClassFixture(Of TestDatabase)

    <Fact>
    Public Sub MainAuditRowGetsANewTransactionIdAndTheStepRowsFollow()
        Dim util As New dbutil()
        Dim db As New DataObjectClass()
        Dim msg As String = "", id As String = ""
        ' A successful save sets msg to "NA" and returns the new transaction id through id. Later
        ' steps key on that id, so this row has to exist before any step row.
        util.SaveMainTransactionAuditLogDetails(db, "77", "", "2026-03-04", "UW--PRD1--NEW", "USER5", "WF1", "5001", 1, 2, "N10", "Proposal", "Online", "UW", msg, id)
        Assert.Equal("NA", msg)
        ' The row is read back by the new id to check the user, the reference and the date parsed
        ' from the "2026-03-04" string.
        Dim row As DataRow = db.getSQLDataRow("select txt_user_id, txt_reference_no, dat_trans_date from ins.cnfgtr_trans_audit_log where num_transaction_id = " & id)
        Assert.Equal("USER5", row("TXT_USER_ID"))
        Assert.Equal("5001", row("TXT_REFERENCE_NO"))
        Assert.Equal(New Date(2026, 3, 4), row("DAT_TRANS_DATE"))
        ' A non-numeric second argument ("x1") makes msg contain "not a number" instead of
        ' reporting "NA".
        util.SaveMainTransactionAuditLogDetails(db, "77", "x1", Nothing, "", "", "", "", 0, 0, "", "", "", "", msg, id)
        Assert.Contains("not a number", msg)

        ' The underwriting step row takes the main row's id. The block id "3" is read back from
        ' its own detail table.
        util.SaveTransactionAuditLogDetailsUW(db, id, "P1", "PRD1", "NEW", "3", "1", msg)
        Assert.Equal("NA", msg)
        Assert.Equal("3", db.getSQLDataRow("select num_block_id from ins.cnfgtr_trans_audit_log_dtls_uw where num_transaction_id = '" & id & "'")(0))
    End Sub

    <Fact>
    Public Sub BlazeLogWritesBothLogsAndFailsWithoutAReference()
        Dim util As New dbutil()
        ' Rows left under B-100 by an earlier run are deleted first, so the count below starts
        ' from zero.
        Call New DataObjectClass().ExecuteSQL("delete from ins.cnfgtr_blaze_log where txt_ref_num1 = 'B-100'")
        Assert.Equal(1, util.BlazeLog("B-100", "B-101", "USER5"))
        ' One BlazeLog call leaves two rows under the first reference. The count comes back as a
        ' Decimal, hence 2D.
        Assert.Equal(2D, New DataObjectClass().getSQLDataRow("select count(*) from ins.cnfgtr_blaze_log where txt_ref_num1 = 'B-100'")(0))
        ' An empty first reference makes BlazeLog return 0.
        Assert.Equal(0, util.BlazeLog("", "B-101", "USER5"))
    End Sub
End Class
