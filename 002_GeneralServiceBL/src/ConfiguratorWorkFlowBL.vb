Imports DbUtility
Imports System.Globalization

Namespace Global.ConfiguratorWorkFlowBL
    ''' <summary>The product's workflow engine over DataAccessClass.</summary>
    Public Class ConfiguratorWorkFlow
        ''' <summary>
        ''' The request and its results share this object. ProcessWorkFlowRequest reads it and
        ''' writes GUIDWorkFlow, ErrorMessage and the rollback flags back into it, so it must be set
        ''' before the call.
        ''' </summary>
        Public Property WorkFlowParameters As ConfiguratorWorkFlowParameters

        ''' <summary>
        ''' Without a GUIDWorkFlow the request begins a transaction of the workflow at its start
        ''' state; with one it records CURRENT_STATE as done by PAGE_ACTION (REPEAT: done again)
        ''' and moves the transaction to the first state that then opens. Returns that state's page
        ''' URL; a failed step is rolled back and gives "?Error=...".
        ''' </summary>
        Public Function ProcessWorkFlowRequest() As String
            Dim objLVParams As ConfiguratorWorkFlowParameters = Me.WorkFlowParameters
            Dim objLVDAL As New DataAccessClass()
            ' One timestamp is taken for the whole request, so every state record written below
            ' carries the same time.
            Dim strLVDate As String = Now.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture)
            ' Upper-cased so that "repeat" in any case selects the REPEAT branch.
            Dim strLVAction As String = UCase(objLVParams.ParamItem("PAGE_ACTION"))
            Dim strLVLinkID As String = objLVParams.ParamItem("LINK_ID")
            ' Used only for an existing transaction; a new one replaces it with the workflow's
            ' start state.
            Dim strLVState As String = objLVParams.CurrentState
            Dim strLVURL As String
            Dim strLVNext As String

            ' An existing transaction id is checked against UserRole, WorkFlowProcessName and
            ' LOBName before any database transaction opens, so this early return needs no
            ' rollback and writes no rollback log.
            If Not String.IsNullOrEmpty(objLVParams.GUIDWorkFlow) AndAlso Not objLVDAL.cfIsValidSystemID(objLVParams.GUIDWorkFlow, objLVParams.UserRole, objLVParams.WorkFlowProcessName, objLVParams.LOBName) Then
                objLVParams.ErrorMessage = "Invalid workflow transaction " & objLVParams.GUIDWorkFlow
                Return "?Error=" & objLVParams.ErrorMessage
            End If

            ' From here to CommitTransaction the DataAccessClass calls run inside one transaction
            ' that the Catch rolls back. Any step that throws, or that Check rejects, undoes the
            ' whole request.
            objLVDAL.IsWorkFlowTransaction = True
            objLVDAL.BeginTransaction()
            Try
                Dim strLVWorkflowID As String = objLVDAL.cfGetWorkflowID(objLVParams.WorkFlowName)
                If strLVWorkflowID = "" Then Throw New Exception("Workflow " & objLVParams.WorkFlowName & " is not defined")
                Dim lstLVStates As List(Of String) = GetStates(objLVDAL, strLVWorkflowID)
                If lstLVStates.Count = 0 Then Throw New Exception("Workflow " & objLVParams.WorkFlowName & " has no states")
                ' States are quoted with their quotes doubled and joined as a list, for the
                ' completed-status and validation calls; for example, A and O'B give 'A','O''B'.
                Dim strLVInitStateIDs As String = "'" & String.Join("','", lstLVStates.Select(Function(x) Replace(x, "'", "''"))) & "'"

                If String.IsNullOrEmpty(objLVParams.GUIDWorkFlow) Then
                    Dim strLVProcess As String = objLVParams.WorkFlowProcessName
                    ' A process name of "0" skips this check; any other name must appear in the
                    ' process table.
                    If strLVProcess <> "0" AndAlso Not Rows(objLVDAL.cfGetProcessDataTable()).Any(Function(r) r("TXT_PROCESS_NAME").ToString = strLVProcess) Then
                        Throw New Exception("Process " & strLVProcess & " is not defined")
                    End If
                    ' The start state is the first state in display order that cfIsStartState
                    ' accepts.
                    strLVState = lstLVStates.FirstOrDefault(Function(x) objLVDAL.cfIsStartState(x))
                    If strLVState Is Nothing Then Throw New Exception("Workflow " & objLVParams.WorkFlowName & " has no start state")
                    ' The new GUID only keys the mapping row. The id handed back in GUIDWorkFlow
                    ' is the sequence number looked up by this GUID after csUpdateWFSequenceNo, so
                    ' these three calls must stay in this order.
                    Dim strLVGUID As String = Guid.NewGuid().ToString()
                    Dim strLVGroup As String = New LOGON.ClsLogin(DataObjectClass.ConnectionString).GetUserRole(objLVParams.AppUserID)
                    objLVDAL.csMapWF_ID_GUID(strLVGUID, objLVParams.WorkFlowName, objLVParams.AppUserID, AssemblyVersion, AssemblyManifestVersion, AssemblyDate, "", strLVProcess, objLVParams.LOBName, 0, strLVGroup)
                    objLVDAL.csUpdateWFSequenceNo(strLVGUID)
                    objLVParams.GUIDWorkFlow = objLVDAL.cfGetWFSeqNo(strLVGUID)
                    ' Fails the request when no sequence number was found for the GUID.
                    Check(objLVDAL, objLVParams.GUIDWorkFlow <> "")
                    objLVDAL.csInsertOrUpdateCurrentState(objLVParams.GUIDWorkFlow, strLVState, 0, strLVDate)
                    Check(objLVDAL)
                    objLVDAL.csUpdateVisitedState(objLVParams.GUIDWorkFlow, strLVState, "0", 0, strLVDate)
                    Check(objLVDAL)
                    strLVURL = objLVDAL.cfGetPageURL(strLVState, objLVParams.WorkFlowName, objLVParams.GUIDWorkFlow)
                    Check(objLVDAL)
                    ' A new transaction returns here, before the Notify call at the end of the
                    ' method, so no notification is sent for the start state.
                    objLVDAL.CommitTransaction()
                    Return strLVURL
                End If

                Dim strLVGUIDWF As String = objLVParams.GUIDWorkFlow
                ' The posted state must be one of this workflow's display-ordered states.
                If Not lstLVStates.Contains(strLVState) Then Throw New Exception("State " & strLVState & " is not a state of workflow " & objLVParams.WorkFlowName)
                objLVDAL.csUpdateNotificationStatus(strLVGUIDWF, objLVParams.AppUserID, 0)
                Dim strLVUpdate As String = objLVParams.ParamItem("UPDATE_LINK_ID")
                ' "1" or "true" in any case forces the mapping to be written even when it already
                ' exists.
                Dim blnLVUpdate As Boolean = strLVUpdate = "1" OrElse UCase(strLVUpdate) = "TRUE"
                ' One mapping per link id and state: a link id already mapped to the state is not added again.
                If Not String.IsNullOrEmpty(strLVLinkID) AndAlso (blnLVUpdate OrElse Not Rows(objLVDAL.cfGetLinkIDDataTable(strLVGUIDWF)).Any(Function(r) r("TXT_LINK_ID").ToString = strLVLinkID AndAlso r("TXT_STATE_NAME").ToString = strLVState)) Then
                    ' A missing OtherStateInfo is stored as an empty string.
                    objLVDAL.csGUIDLinkIDMapping(strLVGUIDWF, strLVLinkID, strLVState, If(objLVParams.OtherStateInfo, ""), strLVAction, blnLVUpdate, 0)
                    Check(objLVDAL)
                End If
                If Not String.IsNullOrEmpty(objLVParams.WorkFlowMessage) Then
                    objLVDAL.csUpdateWFMessage(strLVGUIDWF, objLVParams.WorkFlowMessage, AssemblyVersion, AssemblyManifestVersion, AssemblyDate)
                    Check(objLVDAL)
                End If

                ' The transaction stays on its current state unless the completion branch below
                ' finds a target. This covers REPEAT, a pending approval, and the case where no
                ' target opens.
                strLVNext = strLVState
                ' REPEAT records the state as done again and never moves the transaction.
                If strLVAction = "REPEAT" Then
                    objLVDAL.cfInserCompletedState(strLVGUIDWF, strLVState, "Repeat", 0, strLVDate, objLVParams.OtherStateInfo)
                    objLVDAL.cfUpdateRepeatState(strLVGUIDWF, strLVState, "REPEAT", 0, strLVDate)
                    Check(objLVDAL)
                ElseIf Not objLVDAL.cfIsApprovalPending(strLVGUIDWF) Then
                    objLVDAL.cfInserCompletedState(strLVGUIDWF, strLVState, "Complete", 0, strLVDate, objLVParams.OtherStateInfo)
                    objLVDAL.cfUpdateRepeatState(strLVGUIDWF, strLVState, "COMPLETED", 0, strLVDate)
                    Check(objLVDAL)
                    objLVDAL.csUpdateWFCompletedStatus(strLVGUIDWF, strLVInitStateIDs, 0)
                    Check(objLVDAL)
                    ' A rejected approval sends the transaction back; otherwise the states this one
                    ' enables open when their rules are met, in the workflow's display order.
                    If objLVDAL.cfIsApprovalRejected(strLVGUIDWF) Then
                        ' On rejection the first target in display order is taken without further
                        ' checks. The current state is the fallback when none of the listed names
                        ' is a state of this workflow.
                        strLVNext = FirstListed(lstLVStates, objLVDAL.cfGetTargetSatesforRejection(objLVParams.WorkFlowName, strLVState), Function(x) True, strLVState)
                        objLVDAL.csUpdateRejectedStatus(strLVGUIDWF)
                    Else
                        ' Otherwise a target opens only if it is not already complete and
                        ' cfValidateState returns "1". For example, with targets "B,C", order
                        ' A,B,C,D, B complete and C valid, the result is C; if neither passes, the
                        ' transaction stays.
                        strLVNext = FirstListed(lstLVStates, objLVDAL.cfGetTargetSatesforEnableDisable(objLVParams.WorkFlowName, strLVState), _
                            Function(x) Not objLVDAL.cfCompleteState(objLVParams.WorkFlowName, strLVGUIDWF, x) AndAlso objLVDAL.cfValidateState(strLVGUIDWF, x, strLVInitStateIDs, objLVParams.WorkFlowName) = "1", strLVState)
                    End If
                    Check(objLVDAL)
                End If
                ' Current and visited state are written only on a real move, and only a real move
                ' later triggers Notify.
                If strLVNext <> strLVState Then
                    objLVDAL.csInsertOrUpdateCurrentState(strLVGUIDWF, strLVNext, 0, strLVDate)
                    Check(objLVDAL)
                    objLVDAL.csUpdateVisitedState(strLVGUIDWF, strLVNext, "0", 0, strLVDate)
                    Check(objLVDAL)
                End If
                ' The URL is for the next state, or for the current one when the transaction did
                ' not move.
                strLVURL = objLVDAL.cfGetPageURL(strLVNext, objLVParams.WorkFlowName, strLVGUIDWF)
                Check(objLVDAL)
                If Not String.IsNullOrEmpty(objLVParams.AssemblyVersionCheck) Then
                    Dim dtLVAssembly As DataTable = objLVDAL.cfGetAssemblyInfoStatus(strLVGUIDWF)
                    If Not IsNothing(dtLVAssembly) AndAlso dtLVAssembly.Rows.Count > 0 Then
                        ' The value is 1 when the first column of the first row returned for this
                        ' transaction equals this assembly's version, and 2 otherwise. Nothing is
                        ' appended when no row comes back.
                        strLVURL = AddItem(strLVURL, "ASSEMBLYVERSIONCHECK=" & If(dtLVAssembly.Rows(0)(0).ToString = AssemblyVersion, "1", "2"))
                    End If
                End If
                If Not String.IsNullOrEmpty(objLVParams.ErrorLogCheck) Then
                    Dim dtLVLog As DataTable = objLVDAL.cfGetErrorLogDetails(strLVGUIDWF, strLVState)
                    ' When requested, ERROR_MESSAGE is always appended. It takes the third column
                    ' of the first log row for the posted state, or is empty when no log row
                    ' exists.
                    strLVURL = AddItem(strLVURL, "ERROR_MESSAGE=" & If(IsNothing(dtLVLog) OrElse dtLVLog.Rows.Count = 0, "", dtLVLog.Rows(0)(2).ToString))
                End If
                objLVDAL.CommitTransaction()
            Catch objLVEx As Exception
                ' The database transaction is rolled back first. The workflow-level rollback and
                ' logs below then use a new DataAccessClass, not the one whose transaction was
                ' just undone.
                objLVDAL.RollbackTransaction()
                objLVParams.ErrorMessage = objLVEx.Message
                objLVParams.WFTransRolledback = True
                ' Runs only when a transaction id exists; for a new request, that is once the
                ' sequence number has been read into GUIDWorkFlow.
                If Not String.IsNullOrEmpty(objLVParams.GUIDWorkFlow) Then
                    Dim objLVLog As New DataAccessClass()
                    Dim strLVErr As String = ""
                    Try
                        ' BaseTransRBFailed is true when the workflow rollback returns False or
                        ' throws; its error text in strLVErr is not passed on.
                        objLVParams.BaseTransRBFailed = Not objLVLog.RollbackWorkFlowTransaction(objLVParams.GUIDWorkFlow, strLVState, strLVAction, strLVLinkID, objLVParams.OtherStateInfo, objLVParams.AppUserID, objLVParams.UserRole, strLVErr)
                    Catch
                        objLVParams.BaseTransRBFailed = True
                    End Try
                    objLVLog.cfLogWorkflowRollbackError(objLVParams.GUIDWorkFlow, objLVParams.GUIDWorkFlow, strLVState, objLVParams.AppUserID, objLVEx.Message, AssemblyVersion, AssemblyManifestVersion, AssemblyDate, 0, objLVParams.WorkFlowProcessName, objLVParams.LOBName, objLVParams.UserRole)
                    objLVLog.csInsert_Error_Transaction(objLVParams.GUIDWorkFlow, objLVEx.Message)
                End If
                ' Failures come back in URL form, with the message after "?Error=".
                Return "?Error=" & objLVEx.Message
            End Try
            ' Notification runs after the commit and outside the Try, so a failure while notifying
            ' cannot undo the move already committed.
            If strLVNext <> strLVState Then Notify(objLVParams, strLVNext)
            Return strLVURL
        End Function

        ' The workflow's states by name, in its display order.
        Private Function GetStates(ByVal objLVDAL As DataAccessClass, ByVal strLVWorkflowID As String) As List(Of String)
            ' Every state name is quoted, with its quotes doubled, and the names are joined with
            ' commas and passed to the display-sequence query. Rows whose TXT_WORKFLOW_ID is null
            ' are dropped. An empty state table gives an empty list, which the caller turns into
            ' an error.
            Dim lstLVAll As List(Of String) = Rows(objLVDAL.cfGetAllStateDataTable()).Select(Function(r) "'" & Replace(r("TXT_STATE_NAME").ToString, "'", "''") & "'").ToList()
            If lstLVAll.Count = 0 Then Return New List(Of String)
            Return Rows(objLVDAL.cfGetStateForDispSeqDataTable(strLVWorkflowID, String.Join(",", lstLVAll))) _
                .Where(Function(r) Not IsDBNull(r("TXT_WORKFLOW_ID"))).Select(Function(r) r("TXT_STATE_NAME").ToString).ToList()
        End Function

        ' The first state of the comma list, in the workflow's order, that passes; else the default.
        Private Function FirstListed(ByVal lstLVStates As List(Of String), ByVal strLVList As String, ByVal fnLVOpens As Func(Of String, Boolean), ByVal strLVDefault As String) As String
            ' Names are split on commas without trimming, so "B, C" does not match state C. The
            ' order comes from lstLVStates, not from the list string, so "C,B" with order A,B,C
            ' tries B first.
            Dim arrLVNames() As String = strLVList.Split(","c)
            For Each strLVName As String In lstLVStates
                If arrLVNames.Contains(strLVName) AndAlso fnLVOpens(strLVName) Then Return strLVName
            Next
            Return strLVDefault
        End Function

        ' The group notifications and the mail and SMS configured for the state the transaction
        ' has moved to.
        Private Sub Notify(ByVal objLVParams As ConfiguratorWorkFlowParameters, ByVal strLVState As String)
            Dim objLVDAL As New DataAccessClass()
            Dim strLVErr As String = ""
            ' The state's id is found by name in the full state table, and configuration rows are
            ' matched on that id.
            Dim strLVStateID As String = Rows(objLVDAL.cfGetAllStateDataTable()).Where(Function(r) r("TXT_STATE_NAME").ToString = strLVState).Select(Function(r) r("TXT_STATE_ID").ToString).FirstOrDefault()
            For Each drLVConfig As DataRow In Rows(objLVDAL.cfGetNotificationDetailsDataTable())
                ' A row counts only when it is for this workflow and state and names a
                ' notification group.
                If drLVConfig("TXT_WORKFLOW_NAME").ToString = objLVParams.WorkFlowName AndAlso drLVConfig("TXT_STATE_ID").ToString = strLVStateID AndAlso Not IsDBNull(drLVConfig("TXT_NOTIFI_GRP_ID")) Then
                    ' The caption is the first column of the first row for this transaction, or
                    ' Nothing when there is none. strLVErr is passed to the call but not read
                    ' afterwards.
                    objLVDAL.cfInsertNotificationTrans(objLVParams.GUIDWorkFlow, strLVStateID, objLVParams.UserRole, drLVConfig("TXT_NOTIFI_GRP_ID").ToString, objLVParams.LOBName, objLVParams.WorkFlowProcessName, "PENDING", drLVConfig("TXT_NOTIFI_MSG").ToString, Rows(objLVDAL.cfGetWorkflowCaptionFromWFGuid(objLVParams.GUIDWorkFlow)).Select(Function(r) r(0).ToString).FirstOrDefault(), strLVErr, 0, "")
                End If
            Next
            Dim objLVMsg As New Global.GeneralServiceBL.MessageUtility(New Global.GeneralServiceBL.GeneralService().GenServiceParam)
            ' Type 0 rows are sent as mail and type 1 rows as SMS, both addressed from
            ' TXT_TO_MAILID.
            For Each drLVMail As DataRow In Rows(objLVDAL.cfGetStateNotificationDetails(objLVParams.GUIDWorkFlow, strLVState, 0))
                objLVMsg.SendMailFunc(drLVMail("TXT_TO_MAILID").ToString, objLVParams.SystemMailSender, drLVMail("TXT_SUBJECT").ToString, drLVMail("TXT_MESSAGE_BODY").ToString, "")
            Next
            For Each drLVSMS As DataRow In Rows(objLVDAL.cfGetStateNotificationDetails(objLVParams.GUIDWorkFlow, strLVState, 1))
                objLVMsg.SendSMS(drLVSMS("TXT_TO_MAILID").ToString, drLVSMS("TXT_MESSAGE_BODY").ToString)
            Next
        End Sub

        ' A step's database error (DataObjectClass reports it, it does not throw) fails the request.
        Private Sub Check(ByVal objLVDAL As DataAccessClass, Optional ByVal blnLVOk As Boolean = True)
            If objLVDAL.ErrorMessage <> "" Then Throw New Exception(objLVDAL.ErrorMessage)
            ' Only the start-of-transaction step passes blnLVOk, to fail when no sequence number
            ' came back.
            If Not blnLVOk Then Throw New Exception("The workflow transaction got no id")
        End Sub

        Private Shared Function Rows(ByVal dtLVTable As DataTable) As IEnumerable(Of DataRow)
            ' A Nothing table becomes an empty sequence, so callers can query or loop over a
            ' failed lookup without a null check.
            If IsNothing(dtLVTable) Then Return New DataRow() {}
            Return dtLVTable.Rows.Cast(Of DataRow)()
        End Function

        Private Shared Function AddItem(ByVal strLVURL As String, ByVal strLVItem As String) As String
            ' The separator depends on whether a query string already exists: "page.aspx" plus
            ' "X=1" gives "page.aspx?X=1", and "page.aspx?id=5" gives "page.aspx?id=5&X=1".
            Return strLVURL & If(strLVURL.Contains("?"), "&", "?") & strLVItem
        End Function

        Private Shared ReadOnly Property AssemblyVersion As String
            Get
                Return GetType(ConfiguratorWorkFlow).Assembly.GetName().Version.ToString()
            End Get
        End Property

        Private Shared ReadOnly Property AssemblyManifestVersion As String
            Get
                ' This is the runtime version the assembly was built against, not the assembly's
                ' own version.
                Return GetType(ConfiguratorWorkFlow).Assembly.ImageRuntimeVersion
            End Get
        End Property

        Private Shared ReadOnly Property AssemblyDate As String
            Get
                ' Last write time of the assembly file, on a 12-hour clock with AM/PM.
                Return IO.File.GetLastWriteTime(GetType(ConfiguratorWorkFlow).Assembly.Location).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture)
            End Get
        End Property

        ''' <summary>
        ''' Unlike ProcessWorkFlowRequest, this builds its DataAccessClass with the connection
        ''' string it is given.
        ''' </summary>
        Public Function cfIsApprovalPending(ByVal strWorkFlowGUID As String, ByVal strConnString As String) As Boolean
            Return New DataAccessClass(strConnString).cfIsApprovalPending(strWorkFlowGUID)
        End Function
    End Class

    ''' <summary>A workflow request and what the engine hands back (message, errors, rollback flags).</summary>
    Public Class ConfiguratorWorkFlowParameters
        ''' <summary>
        ''' Keys are case-sensitive, so "page_action" and "PAGE_ACTION" are different items.
        ''' </summary>
        Private objCVParamItems As New Hashtable

        Public Property WorkFlowName As String
        ''' <summary>
        ''' Input for an existing transaction; after a new transaction starts, it holds the sequence
        ''' number that identifies it.
        ''' </summary>
        Public Property GUIDWorkFlow As String
        Public Property LOBName As String
        Public Property WorkFlowProcessName As String
        Public Property UserRole As String
        Public Property AppUserID As String
        Public Property AppSessionID As String
        Public Property SystemMailSender As String
        Public Property SessionIsNothing As Boolean
        Public Property CurrentState As String
        Public Property OtherStateInfo As String
        Public Property ErrorLogCheck As String
        Public Property AssemblyVersionCheck As String
        Public Property WorkFlowMessage As String
        Public Property ErrorMessage As String
        ''' <summary>
        ''' Set on any failure inside the database transaction; BaseTransRBFailed is set only when a
        ''' transaction id existed.
        ''' </summary>
        Public Property WFTransRolledback As Boolean
        Public Property BaseTransRBFailed As Boolean

        ''' <summary>Any other request item by name; Nothing when not set.</summary>
        Public Property ParamItem(ByVal strKey As String) As String
            Get
                Return CStr(objCVParamItems(strKey))
            End Get
            Set(ByVal value As String)
                objCVParamItems(strKey) = value
            End Set
        End Property
    End Class
End Namespace
