Imports Xunit

' Audit log: TransAuditLog.SaveTransAuditLog with the UW details (TransAuditLogDetailsUW).
Public Class AuditLogTests
    Implements IClassFixture(Of ServiceHost)

    ''' <summary>
    ''' An initiation passes no id or date and puts the date last. A completion passes the id, the
    ''' date string and the status first. All other values are fixed, so the rows can be checked
    ''' field by field.
    ''' </summary>
    Private Shared Function Audit(ByVal strTransactionID As String, ByVal enmStatus As TransAuditLogStatus, ByVal objDetails As ITransAuditLogDetails, ByVal strToken As String) As TransAuditLog
        Dim strDate As String = Now.ToString("dd/MM/yyyy HH:mm:ss")
        If enmStatus = TransAuditLogStatus.Initiated Then
            Return New TransAuditLog(objDetails, strToken, "PROPOSAL", "GSBL_TEST", "wf-1", "REF-1", TransAuditLogModule.Underwriting, "9101", "Save Proposal", "AUDIT", "UW_APPROVER", strDate)
        End If
        Return New TransAuditLog(strTransactionID, strDate, enmStatus, objDetails, strToken, "PROPOSAL", "GSBL_TEST", "wf-1", "REF-1", TransAuditLogModule.Underwriting, "9101", "Save Proposal", "AUDIT", "UW_APPROVER")
    End Function

    <Fact>
    Public Sub TransactionIsInitiatedThenCompletedWithItsUWDetails()
        ' SignIn is given a name for each test, and the log rows are tied to the service's
        ' AuthenticationSessionID.
        Dim objService As New GeneralService() With {.ActualConnString = TestDatabase.ConnString}
        Dim strToken As String = ServiceHost.SignIn(objService, "AUDIT")
        Dim objStart As TransAuditLog = Audit(Nothing, TransAuditLogStatus.Initiated, Nothing, strToken)
        ' Saving an initiation fills TransactionID, which later saves use to find the row.
        objStart.SaveTransAuditLog()
        Dim strId As String = objStart.TransactionID
        Dim strSql As String = "select num_session_id, status, num_module, txt_trans_type, txt_reference_no, txt_user_role from ins.cnfgtr_trans_audit_log where num_transaction_id = :p0"
        ' An initiation is expected to have status 0 and num_module 1 for Underwriting. Values are
        ' compared as strings because the numeric columns come back as numbers.
        Assert.Equal({objService.AuthenticationSessionID, "0", "1", "PROPOSAL", "REF-1", "UW_APPROVER"}, ServiceHost.Row(strSql, strId).ItemArray.Select(Function(v) v.ToString()))
        Audit(strId, TransAuditLogStatus.Success, New TransAuditLogDetailsUW("9101", "MOTOR", "NEW", "B1", "S1"), strToken).SaveTransAuditLog()
        ' Success moves the same row to status 1. The UW details go to their own table under the
        ' same transaction id.
        Assert.Equal(1D, ServiceHost.Row(strSql, strId)("status"))
        Dim rowUW As DataRow = ServiceHost.Row("select txt_product_indx, txt_product_code, txt_mod_operation, txt_block_id, txt_section_id from ins.cnfgtr_trans_audit_log_uw where num_transaction_id = :p0", strId)
        Assert.Equal({"9101", "MOTOR", "NEW", "B1", "S1"}, rowUW.ItemArray.Select(Function(v) v.ToString()))
    End Sub

    <Fact>
    Public Sub SaveIsRefusedOutsideItsRules()
        Dim objService As New GeneralService() With {.ActualConnString = TestDatabase.ConnString}
        Dim strToken As String = ServiceHost.SignIn(objService, "AUDIT_RULES")
        ' A token that no sign-in issued.
        Dim ex As ApplicationException = Assert.Throws(Of ApplicationException)(Sub() Audit(Nothing, TransAuditLogStatus.Initiated, Nothing, Guid.NewGuid().ToString()).SaveTransAuditLog())
        Assert.Contains("Session ID not found", ex.InnerException.InnerException.Message)
        ' Completion without an initiated transaction, and a second completion.
        ex = Assert.Throws(Of ApplicationException)(Sub() Audit("987654321", TransAuditLogStatus.Failed, Nothing, strToken).SaveTransAuditLog())
        Assert.Contains("only after Initiation", ex.InnerException.InnerException.Message)
        Dim objStart As TransAuditLog = Audit(Nothing, TransAuditLogStatus.Initiated, Nothing, strToken)
        objStart.SaveTransAuditLog()
        Audit(objStart.TransactionID, TransAuditLogStatus.Failed, Nothing, strToken).SaveTransAuditLog()
        ' Failed gives status -1. After that, a Success on the same id is refused, so a
        ' transaction completes only once.
        Assert.Equal(-1D, ServiceHost.Row("select status from ins.cnfgtr_trans_audit_log where num_transaction_id = :p0", objStart.TransactionID)(0))
        Assert.Throws(Of ApplicationException)(Sub() Audit(objStart.TransactionID, TransAuditLogStatus.Success, Nothing, strToken).SaveTransAuditLog())
        ' Without a transaction id only an initiation is possible.
        ex = Assert.Throws(Of ApplicationException)(Sub() Audit(Nothing, TransAuditLogStatus.Success, Nothing, strToken).SaveTransAuditLog())
        Assert.Contains("only Initiate Transaction is possible", ex.InnerException.InnerException.Message)
    End Sub
End Class
