Imports System.Data.OracleClient
Imports DbUtility
Imports Xunit

' The groups of DataAccessClass's workflow runtime that the workflow engine runs through, on the
' WF_DEMO and WF_DBU definitions (testdb.sql).
Public Class DataAccessWorkFlowTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' When2 falls five minutes after When1 on the same day. States stamped with When2 are the ones
    ''' recorded second.
    ''' </summary>
    Private Const When1 As String = "01/02/2026 10:00:00"
    Private Const When2 As String = "01/02/2026 10:05:00"

    ' Registers a transaction of the workflow for group DBU_SALES and returns its id.
    Private Shared Function NewTransaction(ByVal strWorkflow As String, Optional ByRef strGUID As String = Nothing) As String
        ' The three calls must run in this order. csMapWF_ID_GUID registers the GUID with user,
        ' versions, time, the two type values and group DBU_SALES. csUpdateWFSequenceNo then
        ' assigns the workflow id, which cfGetWFSeqNo reads back. The GUID is returned ByRef for
        ' callers that later query by GUID.
        Dim objDAL As New DataAccessClass()
        strGUID = Guid.NewGuid().ToString()
        objDAL.csMapWF_ID_GUID(strGUID, strWorkflow, "DBU_U1", "1.0.0.0", "v4.0.30319", "01/02/2026 10:00:00 AM", "", "NEWPOLICY", "MOTOR", 0, "DBU_SALES")
        objDAL.csUpdateWFSequenceNo(strGUID)
        Return objDAL.cfGetWFSeqNo(strGUID)
    End Function

    ''' <summary>
    ''' Binds are named by position, so the first value binds to :p0, the second to :p1, and so on.
    ''' ExecuteSQL reports failure through ErrorMessage rather than by throwing, so the assert stops
    ''' the test at the first failed statement.
    ''' </summary>
    Private Shared Sub Exec(ByVal strSQL As String, ParamArray arrValues() As String)
        Dim objDO As New DataObjectClass()
        objDO.ExecuteSQL(strSQL, arrValues.Select(Function(v, i) CType(New OracleParameter("p" & i, v), IDataParameter)).ToArray())
        Assert.Equal("", objDO.ErrorMessage)
    End Sub

    ''' <summary>
    ''' Updating the sequence number a second time for the same GUID must keep the id it already
    ''' had. cfIsValidSystemID accepts the id only with the group and the first type value given at
    ''' registration.
    ''' </summary>
    <Fact>
    Public Sub TransactionIsRegisteredOnceWithOneIdAndItsGroup()
        Dim objDAL As New DataAccessClass()
        Dim strGUID As String = Nothing
        Dim strID As String = NewTransaction("WF_DEMO", strGUID)
        Assert.Matches("^W\d+$", strID)
        objDAL.csUpdateWFSequenceNo(strGUID)
        Assert.Equal(strID, objDAL.cfGetWFSeqNo(strGUID))
        Assert.True(objDAL.cfIsValidSystemID(strID, "DBU_SALES", "NEWPOLICY", "MOTOR"))
        Assert.False(objDAL.cfIsValidSystemID(strID, "DBU_UW", "NEWPOLICY", "MOTOR"))
        Assert.False(objDAL.cfIsValidSystemID(strID, "DBU_SALES", "RENEWAL", "MOTOR"))
        ' A second registration of the same GUID updates the row.
        objDAL.csMapWF_ID_GUID(strGUID, "WF_DEMO", "DBU_U1", "2.0.0.0", "v4.0.30319", "01/02/2026 11:00:00 AM", "SAVE")
        ' Both reads see the values of the latest registration, and cfGetAssemblyInfoStatus is
        ' looked up by workflow id, not by GUID.
        Assert.Equal("SAVE", objDAL.cfStateAction(strGUID))
        Assert.Equal("2.0.0.0", objDAL.cfGetAssemblyInfoStatus(strID).Rows(0)(0))
    End Sub

    <Fact>
    Public Sub CurrentAndVisitedStatesAndLinkIds()
        Dim objDAL As New DataAccessClass()
        Dim strID As String = NewTransaction("WF_DEMO")
        ' Each state is set as current and then marked visited with the same time, PROPOSAL at
        ' When1 and APPROVAL at When2.
        objDAL.csInsertOrUpdateCurrentState(strID, "WFD_PROPOSAL", 0, When1)
        objDAL.csUpdateVisitedState(strID, "WFD_PROPOSAL", "0", 0, When1)
        objDAL.csInsertOrUpdateCurrentState(strID, "WFD_APPROVAL", 0, When2)
        objDAL.csUpdateVisitedState(strID, "WFD_APPROVAL", "1", 0, When2)
        ' The last visited and current state is the one recorded second. cfGetVisitedState joins
        ' every visited state with commas, PROPOSAL first.
        Assert.Equal("WFD_APPROVAL", objDAL.cfGetLastVisitedState(strID))
        Assert.Equal("WFD_APPROVAL", objDAL.cfGetCurrentStateforFetch(strID, "0"))
        Assert.Equal("WFD_PROPOSAL,WFD_APPROVAL", objDAL.cfGetVisitedState(strID))
        ' After APPROVAL is marked with "1", cfIsStateVisited returns 2. Marking it again with "0"
        ' brings the result back to 1.
        Assert.Equal(2, objDAL.cfIsStateVisited(strID, "WFD_APPROVAL"))
        objDAL.csUpdateVisitedState(strID, "WFD_APPROVAL", "0", 0, When2)
        Assert.Equal(1, objDAL.cfIsStateVisited(strID, "WFD_APPROVAL"))

        ' A link id mapped with "NEWPOLICY_MOTOR" is returned by cfGetSateLinkIDs under the key
        ' "Proposal No".
        objDAL.csGUIDLinkIDMapping(strID, "L1" & strID, "WFD_PROPOSAL", "NEWPOLICY_MOTOR")
        Assert.Equal("L1" & strID, objDAL.cfGetSateLinkIDs(strID)("Proposal No"))
        ' With the last argument True, the table holds a single row and column 1 has L2.
        ' cfGetWorkFlowIDforFetch then finds the workflow id back from L2 plus workflow, group and
        ' type values.
        objDAL.csGUIDLinkIDMapping(strID, "L2" & strID, "WFD_PROPOSAL", "NEWPOLICY_MOTOR", "", True)
        Assert.Equal("L2" & strID, objDAL.cfGetLinkIDDataTable(strID).Rows.Cast(Of DataRow).Single()(1))
        Assert.Equal(strID, objDAL.cfGetWorkFlowIDforFetch("L2" & strID, "9001", "WF_DEMO", "DBU_SALES", "NEWPOLICY", "MOTOR"))
        ' With False, L3 is added beside the existing row, giving two rows.
        objDAL.csGUIDLinkIDMapping(strID, "L3" & strID, "WFD_PROPOSAL", "", "", False)
        Assert.Equal(2, objDAL.cfGetLinkIDDataTable(strID).Rows.Count)
    End Sub

    ''' <summary>
    ''' Runs on WF_DBU, whose definition makes APPROVAL complete along with PROPOSAL.
    ''' </summary>
    <Fact>
    Public Sub CompletingAStateCompletesItsDependentsAndTheWorkflow()
        Dim objDAL As New DataAccessClass()
        Dim strID As String = NewTransaction("WF_DBU")
        ' Before any completion is inserted, cfCompleteState reports False for PROPOSAL.
        Assert.False(objDAL.cfCompleteState("WF_DBU", strID, "WFD_PROPOSAL"))
        objDAL.cfInserCompletedState(strID, "WFD_PROPOSAL", "Complete", 0, When1)
        ' Only PROPOSAL was inserted, yet APPROVAL is listed too. The names are sorted before
        ' comparing, so the order cfGetCompletedState returns does not matter.
        Assert.Equal({"WFD_APPROVAL", "WFD_PROPOSAL"}, objDAL.cfGetCompletedState(strID).Split(","c).OrderBy(Function(x) x))
        Assert.True(objDAL.cfCompleteState("WF_DBU", strID, "WFD_APPROVAL"))
        Assert.False(objDAL.cfIsWorkFlowCompleted(strID))
        ' The states are passed as single-quoted, comma-separated names. With WFD_POLICY, never
        ' completed, in the list, the workflow stays open. The next call lists just the two
        ' completed states and closes it.
        objDAL.csUpdateWFCompletedStatus(strID, "'WFD_PROPOSAL','WFD_APPROVAL','WFD_POLICY'")
        Assert.False(objDAL.cfIsWorkFlowCompleted(strID))
        objDAL.csUpdateWFCompletedStatus(strID, "'WFD_PROPOSAL','WFD_APPROVAL'")
        Assert.True(objDAL.cfIsWorkFlowCompleted(strID))
    End Sub

    <Fact>
    Public Sub RollbackKeepsWhatWasCommittedAndTheErrorIsLogged()
        Dim objDAL As New DataAccessClass()
        Dim strGUID As String = Nothing
        Dim strID As String = NewTransaction("WF_DEMO", strGUID)
        objDAL.csInsertOrUpdateCurrentState(strID, "WFD_PROPOSAL", 0, When1)
        objDAL.csUpdateVisitedState(strID, "WFD_PROPOSAL", "0", 0, When1)
        objDAL.csInsertOrUpdateCurrentState(strID, "WFD_APPROVAL", 0, When2)
        objDAL.csUpdateVisitedState(strID, "WFD_APPROVAL", "0", 0, When2)
        objDAL.csGUIDLinkIDMapping(strID, "A" & strID, "WFD_APPROVAL", "")
        objDAL.cfInserCompletedState(strID, "WFD_APPROVAL", "Complete", 0, When2)
        Dim strErr As String = Nothing
        ' The engine has already rolled back the failed step's own transaction; what was committed stays.
        Assert.True(objDAL.RollbackWorkFlowTransaction(strID, "WFD_APPROVAL", "NEXT", "A" & strID, "", "DBU_U1", "DBU_SALES", strErr))
        ' After the rollback, the completion, the last visited state and the link id recorded
        ' before it are all still there.
        Assert.True(objDAL.cfCompleteState("WF_DEMO", strID, "WFD_APPROVAL"))
        Assert.Equal("WFD_APPROVAL", objDAL.cfGetLastVisitedState(strID))
        Assert.Equal("A" & strID, objDAL.cfGetLinkIDDataTable(strID).Rows(0)("TXT_LINK_ID"))
        ' For an unknown id, False is returned and the reason comes back through the ByRef strErr.
        Assert.False(objDAL.RollbackWorkFlowTransaction("W0", "WFD_APPROVAL", "NEXT", "", "", "DBU_U1", "DBU_SALES", strErr))
        Assert.Equal("Workflow transaction W0 not found", strErr)

        ' The message deliberately contains an apostrophe, so the stored rollback message shows
        ' how it is written.
        Assert.True(objDAL.cfLogWorkflowRollbackError(strID, strID, "WFD_APPROVAL", "DBU_U1", "it's broken", "1.0.0.0", "v4.0.30319", "01/02/2026 10:00:00 AM"))
        objDAL.csInsert_Error_Transaction(strID, "step failed")
        ' cfGetErrorLogDetails finds the same entry by workflow id or by GUID, with the message in
        ' column 2.
        Dim dtLog As DataTable = objDAL.cfGetErrorLogDetails(strID, "WFD_APPROVAL")
        Assert.Equal("step failed", dtLog.Rows(0)(2))
        Assert.Equal("step failed", objDAL.cfGetErrorLogDetails(strGUID, "WFD_APPROVAL").Rows(0)(2))
        Dim dtMsg As DataTable = New DataObjectClass().getSQLDataTable("SELECT txt_rollback_message FROM workflow_transaction WHERE txt_wf_trans_id = :id", New IDataParameter() {New OracleParameter("id", strID)})
        ' The rollback message ends with WFSEQ, the id, the state and ERROR:, followed by the
        ' text. The apostrophe of "it's broken" is stored as a backtick.
        Assert.EndsWith("WFSEQ " & strID & " WFD_APPROVAL ERROR: it`s broken", dtMsg.Rows(0)(0).ToString)
    End Sub

    <Fact>
    Public Sub GroupNotificationInbox()
        ' The sender, DBU_SALES, is also the group NewTransaction registered.
        Dim objDAL As New DataAccessClass() With {.FetchLimit = 10}
        Dim strID As String = NewTransaction("WF_DBU")
        Dim strMsg As String = Nothing
        ' The sender is dropped from the recipients.
        Assert.Equal(1, objDAL.cfInsertNotificationTrans(strID, "9002", "DBU_SALES", "DBU_UW,DBU_SALES", "MOTOR", "9001", "PENDING", "Please approve", "WF_DBU", strMsg, 0, ""))
        Assert.Equal("Notification successfully sent", strMsg)
        Assert.Equal(1, CInt(objDAL.cfCheckNotification(strID, "9002").Rows(0)(0)))
        Assert.True(objDAL.cfIsNotificationOpen(strID, "DBU_SALES"))
        ' Single requires exactly one row for this workflow id in the receiving group's list. That
        ' row is typed IN and carries the state display name "Approval".
        Dim drIn As DataRow = objDAL.cfNotificationDetails("DBU_UW").Rows.Cast(Of DataRow).Single(Function(r) r(0).ToString = strID)
        Assert.Equal("IN", drIn("NOT_TYPE"))
        Assert.Equal("Approval", drIn("TXT_STATE_DISPLAY_NAME"))
        ' A user of the receiving group acts: its notifications are done.
        objDAL.csUpdateNotificationStatus(strID, "DBU_U2")
        Assert.False(objDAL.cfIsNotificationOpen(strID, "DBU_SALES"))
        ' After the status update, the same row is typed OUT.
        Assert.Equal("OUT", objDAL.cfNotificationDetails("DBU_UW").Rows.Cast(Of DataRow).Single(Function(r) r(0).ToString = strID)("NOT_TYPE"))

        ' A second transaction checks the form with a state argument. An update by DBU_U1, the
        ' user NewTransaction registers, closes the notification as well.
        Dim strID2 As String = NewTransaction("WF_DBU")
        objDAL.cfInsertNotificationTrans(strID2, "9002", "DBU_SALES", "DBU_UW", "MOTOR", "9001", "PENDING", "Please approve", "WF_DBU", strMsg, 0, "")
        objDAL.csUpdateNotificationStatus(strID2, "DBU_U1", "WFD_APPROVAL")
        Assert.False(objDAL.cfIsNotificationOpen(strID2, "DBU_SALES"))
    End Sub

    <Fact>
    Public Sub ApprovalPendingAndRejected()
        Dim objDAL As New DataAccessClass()
        Dim strID As String = NewTransaction("WF_DEMO")
        ' The request rows below carry this link id as trans_no and the workflow id as
        ' txt_workflow_appr_guid.
        objDAL.csGUIDLinkIDMapping(strID, "916002", "WFD_PROPOSAL", "")
        Assert.False(objDAL.cfIsApprovalPending(strID))
        ' Rows left by earlier runs are removed first so the pending and remarks lookups see only
        ' the rows inserted here.
        Exec("DELETE FROM cnfgtr_request WHERE trans_no = '916002'")
        Exec("DELETE FROM cnfgtr_request_approval WHERE requestid = 91602")
        ' Two requests with status 'I' for two groups make approval pending. The details give the
        ' remark and the groups sorted and joined with a comma.
        Exec("INSERT INTO cnfgtr_request (requestid, trans_no, grpid, request_status, remarks, txt_workflow_appr_guid) VALUES (91601, '916002', :p0, 'I', 'Check premium', :p1)", "DBU_UW", strID)
        Exec("INSERT INTO cnfgtr_request (requestid, trans_no, grpid, request_status, remarks, txt_workflow_appr_guid) VALUES (91602, '916002', :p0, 'I', 'Check premium', :p1)", "DBU_SALES", strID)
        Assert.True(objDAL.cfIsApprovalPending(strID))
        Dim drPending As DataRow = objDAL.cfApprovalPendingDetails(strID).Rows(0)
        Assert.Equal("Check premium", drPending(0))
        Assert.Equal("DBU_SALES,DBU_UW", drPending(1))
        Assert.False(objDAL.cfIsApprovalRejected(strID))
        ' Setting both requests to 'R' makes the approval rejected and no longer pending.
        Exec("UPDATE cnfgtr_request SET request_status = 'R' WHERE txt_workflow_appr_guid = :p0", strID)
        Assert.True(objDAL.cfIsApprovalRejected(strID))
        Assert.False(objDAL.cfIsApprovalPending(strID))
        ' The approver's remarks beside the request's reason.
        Exec("INSERT INTO cnfgtr_request_approval (requestid, date_of_approval, remarks) VALUES (91602, DATE '2026-11-26', 'Premium too low')")
        ' Only request 91602 has an approval row, so exactly one row comes back. It holds
        ' REJECTED, that request's group, the date as dd/MM/yyyy, the approver's remarks, then the
        ' request's remarks.
        Dim drRemarks As DataRow = objDAL.cfApprovalRemarksDetails(strID).Rows.Cast(Of DataRow).Single()
        Assert.Equal({"REJECTED", "DBU_SALES", "26/11/2026", "Premium too low", "Check premium"}, drRemarks.ItemArray.Take(5).Select(Function(v) v.ToString()))

        ' RI approval: an RI transaction with a reinsurance mapping of its link id.
        Exec("DELETE FROM cnfgtr_d_all_transactions WHERE trans_id = '916002'")
        Exec("DELETE FROM cnfgtr_ri_uw_map WHERE ref_no = '916002'")
        ' Status 'RI' alone is not enough: cfIsRIApprovalApproved turns True only once the map row
        ' for the link id exists. It turns False again when the status becomes 'nri'.
        Exec("INSERT INTO cnfgtr_d_all_transactions (trans_id, status) VALUES ('916002', 'RI')")
        Assert.False(objDAL.cfIsRIApprovalApproved(strID))
        Exec("INSERT INTO cnfgtr_ri_uw_map (ref_no) VALUES ('916002')")
        Assert.True(objDAL.cfIsRIApprovalApproved(strID))
        Exec("UPDATE cnfgtr_d_all_transactions SET status = 'nri' WHERE trans_id = '916002'")
        Assert.False(objDAL.cfIsRIApprovalApproved(strID))
    End Sub

    <Fact>
    Public Sub QuoteStatesAndQuoteTransactions()
        Dim objDAL As New DataAccessClass()
        Dim strID As String = NewTransaction("WF_DEMO")
        ' Mapping a link id with "NEWPOLICY_MOTOR" on WFD_PROPOSAL makes that state a quote state
        ' for this transaction, while WFD_APPROVAL is not.
        objDAL.csGUIDLinkIDMapping(strID, "916001", "WFD_PROPOSAL", "NEWPOLICY_MOTOR")
        Assert.True(objDAL.cfIsWorkFlowQuoteState(strID, "WFD_PROPOSAL"))
        Assert.False(objDAL.cfIsWorkFlowQuoteState(strID, "WFD_APPROVAL"))
        Assert.Equal("WFD_PROPOSAL", objDAL.cfGetWFQuoteStateName())
        ' The quote flag is off until csUpdateWFIsQuoteStatus sets it, and that call returns True.
        Assert.False(objDAL.cfIsWFQuoteTransaction(strID))
        Assert.True(objDAL.csUpdateWFIsQuoteStatus(strID))
        Assert.True(objDAL.cfIsWFQuoteTransaction(strID))
        ' Link id 916001 is a quote proposal. 916003 counts as one only when the second argument
        ' is True.
        Assert.True(objDAL.cfIsQuoteProposal("916001"))
        Assert.False(objDAL.cfIsQuoteProposal("916003"))
        Assert.True(objDAL.cfIsQuoteProposal("916003", True))
    End Sub
End Class
