Imports Xunit

' The workflow jobs of GeneralService on the WF_DEMO definition
' (examples/GeneralServiceBL/workflow-definition.sql, loaded by testdb.sql).
<Collection("MailSms")>
Public Class WorkFlowTests
    Implements IClassFixture(Of TestDatabase)
    Private ReadOnly standIns As MailSmsStandIns

    ''' <summary>
    ''' The MailSmsStandIns fixture comes from the MailSms collection shared with SmsTests, so these
    ''' mail and SMS checks never run at the same time as those.
    ''' </summary>
    Public Sub New(ByVal fixture As MailSmsStandIns)
        standIns = fixture
    End Sub

    ''' <summary>
    ''' Starts a WF_DEMO workflow for WF_USER with LOB MOTOR and process NEWPOLICY. The result is
    ''' the workflow GUID and the first page, joined by "**".
    ''' </summary>
    Friend Shared Function Initiate() As String
        Return New GeneralService().InitiateWorkFlow(New Dictionary(Of String, String) From {
            {"WORKFLOW_NAME", "WF_DEMO"}, {"AppUserID", "WF_USER"}, {"LOB", "MOTOR"}, {"PROCESS_NAME", "NEWPOLICY"}})
    End Function

    ''' <summary>
    ''' Builds a full SetWorkFlowStates request that submits strState for the given GUID and link
    ''' id. WORKFLOW_MSG is added only when a message is given.
    ''' </summary>
    Friend Shared Function Move(ByVal strGUID As String, ByVal strLinkID As String, ByVal strState As String, Optional ByVal strAction As String = "NEXT", Optional ByVal strMsg As String = Nothing) As GeneralServiceResult
        Dim dicParams As New Dictionary(Of String, String) From {
            {"WORKFLOW_NAME", "WF_DEMO"}, {"GUID_WORKFLOW", strGUID}, {"LOB", "MOTOR"}, {"PROCESS_NAME", "NEWPOLICY"},
            {"UserRole", "WF_GROUP"}, {"AppUserID", "WF_USER"}, {"AppSessionID", "S1"}, {"SystemMailSender", "wf@127.0.0.1"},
            {"SessionIsNothing", "False"}, {"CURRENT_STATE", strState}, {"PAGE_ACTION", strAction}}
        If strMsg IsNot Nothing Then dicParams("WORKFLOW_MSG") = strMsg
        Return New GeneralService().SetWorkFlowStates(strLinkID, dicParams)
    End Function

    ' A request on WFD_PROPOSAL with link id P<GUID> and the items given as key, value, ...
    Private Shared Function MoveWith(ByVal strGUID As String, ByVal ParamArray arrItems() As String) As GeneralServiceResult
        ' Uses the same base request as Move but fixed to WFD_PROPOSAL and NEXT, so tests pass
        ' only the keys they add or override.
        Dim dicParams As New Dictionary(Of String, String) From {
            {"WORKFLOW_NAME", "WF_DEMO"}, {"GUID_WORKFLOW", strGUID}, {"LOB", "MOTOR"}, {"PROCESS_NAME", "NEWPOLICY"},
            {"UserRole", "WF_GROUP"}, {"AppUserID", "WF_USER"}, {"AppSessionID", "S1"}, {"SystemMailSender", "wf@127.0.0.1"},
            {"SessionIsNothing", "False"}, {"CURRENT_STATE", "WFD_PROPOSAL"}, {"PAGE_ACTION", "NEXT"}}
        ' Items are read in pairs and an odd last item is skipped. For example, five items give i
        ' = 0 and 2, and no items give no pass at all.
        For i As Integer = 0 To arrItems.Length - 2 Step 2
            dicParams(arrItems(i)) = arrItems(i + 1)
        Next
        Return New GeneralService().SetWorkFlowStates("P" & strGUID, dicParams)
    End Function

    <Fact>
    Public Sub WorkflowBeginsAndMovesOnStateByState()
        Dim objService As New GeneralService()
        ' Splitting at "**" puts the GUID at index 0 and the page at index 1. Later tests split at
        ' a single "*" and still find the GUID at index 0.
        Dim arrStart() As String = Initiate().Split(New String() {"**"}, StringSplitOptions.None)
        Dim strGUID As String = arrStart(0)
        ' The GUID is W followed by digits; the pending-approval test turns those digits into a
        ' request id.
        Assert.Matches("^W\d+$", strGUID)
        Assert.Equal("Proposal.aspx?MODE=NEW", arrStart(1))

        ' The link id is P plus the GUID. The HTML table passed as WORKFLOW_MSG comes back both as
        ' the message list and from GetWorkFlowMessageHtml.
        Dim objResult As GeneralServiceResult = Move(strGUID, "P" & strGUID, "WFD_PROPOSAL", "NEXT", "<table><tr><td>Proposal</td><td>P" & strGUID & "</td></tr></table>")
        Assert.Equal("", objResult.ErrorText)
        ' WFD_POLICY is enabled too, but its rule (WFD_APPROVAL complete) is not met yet.
        Assert.Equal("Approval.aspx?PROPOSAL=P" & strGUID, objResult.ConfWFHelper.WFStateAction)
        Assert.Equal(strGUID, objResult.ConfWFHelper.WFSystemID)
        Assert.Equal("Proposal No", objResult.ConfWFHelper.GetLinkIDData(0).LinkIDName)
        Assert.Equal("P" & strGUID, objResult.ConfWFHelper.GetLinkIDData(0).LinkID)
        Assert.Equal("P" & strGUID, objResult.ConfWFHelper.WFMessageList(0).ItemValue)

        ' GetCompltedSates is the member's own name. After one move only WFD_PROPOSAL is
        ' completed, while WFD_APPROVAL is visited and is the last state.
        Dim objState As WorkFlowStateInfo = objService.GetWorkFlowState(strGUID).WorkFlowStateInfo
        Assert.Equal("WFD_PROPOSAL", objState.GetCompltedSates)
        Assert.Equal("WFD_PROPOSAL,WFD_APPROVAL", objState.GetVisitedStates)
        Assert.Equal("WFD_APPROVAL", objState.GetLastVisitedState)
        ' WFD_APPROVAL notifies group WF_APPROVERS.
        Assert.Equal(1, CInt(New DbUtility.DataAccessClass().cfCheckNotification(strGUID, "9002").Rows(0)(0)))
        ' The notification row of this workflow carries the workflow's caption.
        Assert.Equal("Demo workflow", ServiceHost.Row("SELECT txt_workflow_caption FROM workflow_notification_trans WHERE txt_workflow_guid = :p0", strGUID)(0))
        ' Of the three colon-separated states given, the answer lists WFD_APPROVAL and WFD_POLICY.
        Assert.Equal("WFD_APPROVAL:WFD_POLICY", objService.GetWorkFlowPossibleStates("WF_DEMO", strGUID, "WFD_PROPOSAL:WFD_APPROVAL:WFD_POLICY"))
        Assert.Equal("<table><tr><td>Proposal</td><td>P" & strGUID & "</td></tr></table>", objService.GetWorkFlowMessageHtml(strGUID))
        Assert.Equal("Proposal", objService.GetWorkFlowMessageList(strGUID).ConfWFHelper.WFMessageList(0).ItemLabel)

        ' Submitting WFD_APPROVAL with link id A plus the GUID now meets WFD_POLICY's rule. The
        ' action then points to the policy page, and WFD_POLICY becomes the last visited state.
        Assert.Equal("Policy.aspx?PROPOSAL=P" & strGUID, Move(strGUID, "A" & strGUID, "WFD_APPROVAL").ConfWFHelper.WFStateAction)
        Assert.Equal("WFD_POLICY", objService.GetWorkFlowState(strGUID).WorkFlowStateInfo.GetLastVisitedState)
    End Sub
    <Fact>
    Public Sub EnteringAStateSendsItsMailAndSms()
        Dim strMark As String = Guid.NewGuid().ToString("N")
        Dim objDO As New DbUtility.DataObjectClass()
        ' One parameter named mark serves both :mark placeholders in each statement.
        Dim arrMark() As IDataParameter = {New System.Data.OracleClient.OracleParameter("mark", strMark)}
        ' WFD_APPROVAL's rules: a mail (0) and an SMS (1).
        objDO.ExecuteSQL("INSERT INTO confsys.workflow_state_notification (txt_workflow_id, txt_state_id, num_mailsms, txt_to_mailid, txt_subject, txt_message_body, txt_message_mode) VALUES ('9001', 9002, 0, 'uw@client.test', 'Approve ' || :mark, 'Proposal waits', 'Mail'), ('9001', 9002, 1, '9800000009', NULL, 'Approve ' || :mark, 'SMS')", arrMark)
        ' The Finally deletes both inserted rules even when an assertion fails, so later moves
        ' into WFD_APPROVAL send nothing extra.
        Try
            Dim strGUID As String = Initiate().Split("*"c)(0)
            Assert.Equal("", Move(strGUID, "P" & strGUID, "WFD_PROPOSAL").ErrorText)
            ' Exactly one mail with this subject must arrive, addressed as the mail rule says, and
            ' exactly one SMS goes to the rule's number.
            Assert.Contains("X-RcptTo: uw@client.test", Assert.Single(standIns.Mails("Subject: Approve " & strMark)))
            Assert.Equal("9800000009", Assert.Single(standIns.Sms(strMark))(1))
            ' Both deliveries leave a success status row.
            Assert.Equal(2, standIns.StatusRows(strMark).Select("is_success = 'S'").Length)
        Finally
            objDO.ExecuteSQL("DELETE FROM confsys.workflow_state_notification WHERE txt_subject = 'Approve ' || :mark OR txt_message_body = 'Approve ' || :mark", arrMark)
        End Try
    End Sub

    <Fact>
    Public Sub UnknownTransactionIsRefused()
        ' GUID W0 names no workflow, and the error text quotes it.
        Assert.Equal("Invalid workflow transaction W0", Move("W0", "P0", "WFD_PROPOSAL").ErrorText)
    End Sub

    <Fact>
    Public Sub FailingStepIsRolledBackAndLogged()
        Dim strGUID As String = Initiate().Split("*"c)(0)
        ' The first request completes WFD_PROPOSAL normally and records the states and the link id
        ' that are checked after the failure.
        Assert.Equal("", MoveWith(strGUID).ErrorText)
        ' Other state info longer than its column makes the link mapping step fail.
        Dim objResult As GeneralServiceResult = MoveWith(strGUID, "UPDATE_LINK_ID", "1", "OTHER_STATE_INFO", New String("X"c, 201))
        ' The error text is the database's message. The workflow transaction was rolled back, and
        ' the base rollback did not fail.
        Assert.Contains("value too long", objResult.ErrorText)
        Assert.True(objResult.ConfWFHelper.WFTransRolledback)
        Assert.False(objResult.ConfWFHelper.BaseTransRBFailed)
        ' What the steps before it recorded stays.
        Dim objState As WorkFlowStateInfo = New GeneralService().GetWorkFlowState(strGUID).WorkFlowStateInfo
        Assert.Equal("WFD_PROPOSAL", objState.GetCompltedSates)
        Assert.Equal("WFD_PROPOSAL,WFD_APPROVAL", objState.GetVisitedStates)
        Assert.Equal("WFD_APPROVAL", objState.GetLastVisitedState)
        Assert.Equal("P" & strGUID, Assert.Single(objResult.ConfWFHelper.GetLinkIDData).LinkID)
        ' The next request that asks for the error log gets the logged error back.
        Assert.Equal(objResult.ErrorText, MoveWith(strGUID, "ErrorLogCheck", "1").ErrorText)
    End Sub

    <Fact>
    Public Sub PendingApprovalHoldsTheStateAndGivesItsMessage()
        Dim strGUID As String = Initiate().Split("*"c)(0)
        Dim objDO As New DbUtility.DataObjectClass()
        objDO.ExecuteSQL("INSERT INTO cnfgtr_request (requestid, trans_no, grpid, forwardedgprid, request_status, remarks, txt_workflow_appr_guid) VALUES (:id, :trans, 'WF_GROUP', 'UW_HEAD', 'I', 'Premium above limit', :guid)",
            New IDataParameter() {New System.Data.OracleClient.OracleParameter("id", CInt(strGUID.Substring(1))), New System.Data.OracleClient.OracleParameter("trans", "P" & strGUID), New System.Data.OracleClient.OracleParameter("guid", strGUID)})
        ' An empty ErrorMessage shows that the insert went through before the move is tried.
        Assert.Equal("", objDO.ErrorMessage)
        Dim objResult As GeneralServiceResult = Move(strGUID, "P" & strGUID, "WFD_PROPOSAL")
        ' While the request is pending, the move gives no page, returns the request's remarks and
        ' group, and completes no state.
        Assert.Equal("", objResult.ConfWFHelper.WFStateAction)
        Assert.Equal("Premium above limit", objResult.ConfWFHelper.GetApprovalMsg(0).Remarks)
        Assert.Equal("UW_HEAD", objResult.ConfWFHelper.GetApprovalMsg(0).Group)
        Assert.Equal("", New GeneralService().GetWorkFlowState(strGUID).WorkFlowStateInfo.GetCompltedSates)
        ' Submitted again while held, then approved: the link id stays mapped once.
        Assert.Equal("", Move(strGUID, "P" & strGUID, "WFD_PROPOSAL").ConfWFHelper.WFStateAction)
        ' Status A releases the hold, so the next submission moves on to the approval page.
        objDO.ExecuteSQL("UPDATE cnfgtr_request SET request_status = 'A' WHERE txt_workflow_appr_guid = :guid", New IDataParameter() {New System.Data.OracleClient.OracleParameter("guid", strGUID)})
        objResult = Move(strGUID, "P" & strGUID, "WFD_PROPOSAL")
        Assert.Equal("Approval.aspx?PROPOSAL=P" & strGUID, objResult.ConfWFHelper.WFStateAction)
        ' After three submissions there is still a single link id entry.
        Assert.Equal("P" & strGUID, Assert.Single(objResult.ConfWFHelper.GetLinkIDData).LinkID)
    End Sub

    <Fact>
    Public Sub ModeOfOperationListsTheGroupsModesForTheProduct()
        ' The modes come back as a list that starts with a comma, ",NEW,ENDT". A product with no
        ' modes gives an empty string.
        Assert.Equal(",NEW,ENDT", New GeneralService().GetWorkFlowModeOfOperation("WF_GROUP", "WFP01"))
        Assert.Equal("", New GeneralService().GetWorkFlowModeOfOperation("WF_GROUP", "WFP99"))
    End Sub
    <Fact>
    Public Sub AssemblyVersionCheckReportsAMismatch()
        Dim strGUID As String = Initiate().Split("*"c)(0)
        Assert.Equal("", MoveWith(strGUID, "AssemblyVersionCheck", "1").ErrorText)
        Dim objDO As New DbUtility.DataObjectClass()
        objDO.ExecuteSQL("UPDATE workflow_transaction SET txt_assembly_version = '0.0.0.1' WHERE txt_wf_trans_id = :id", New IDataParameter() {New System.Data.OracleClient.OracleParameter("id", strGUID)})
        Assert.Equal("Assembly Version Mismatch", MoveWith(strGUID, "AssemblyVersionCheck", "1").ErrorText)
    End Sub
End Class
