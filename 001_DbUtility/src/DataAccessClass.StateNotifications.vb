' Reads and maintains per-state notification settings for workflows, stored in
' CONFSYS.WORKFLOW_STATE_NOTIFICATION, and looks up the proposal, customer, user and document data
' used alongside them. Every method builds one SQL string by concatenation, doubling single quotes
' in text values so they stay inside their literals. Each method hands that string to the shared
' objDataObject, which runs the queries and owns the transaction. The insert, update and delete
' methods open a transaction, treat an empty ErrorMessage as success, then commit or roll back and
' return 1 or 0, with the reason in a ByRef message. Settings rows are split by NUM_MAILSMS (0 or
' 1) and by whether TXT_MESSAGE_MODE is 'Approval', and each write acts on one channel and one
' side of that split.
Imports translatorLib
Imports System
Imports System.Web
Imports System.Security.Cryptography
Imports System.Security
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports Microsoft.VisualBasic
Imports ADODB

Partial Public Class DataAccessClass

#Region "Work Flow Functions"
    ''' <summary>
    ''' Counts WORKFLOW_NOTIFICATION_TRANS rows for this workflow GUID and state and returns a
    ''' one-row table whose CNT column the caller reads. Any exception is swallowed and yields
    ''' Nothing, so callers must check for Nothing before reading CNT.
    ''' </summary>
    Public Function cfCheckNotification(ByVal strWFGUID As String, _
ByVal strSTATEID As String) As DataTable

        Dim strSQL As String
        Dim dtHoldData As DataTable = Nothing
        Try

            strSQL = "select count(1) CNT from WORKFLOW_NOTIFICATION_TRANS where TXT_WORKFLOW_GUID = '" & Replace(strWFGUID, "'", "''") & "' and TXT_STATE_ID ='" & Replace(strSTATEID, "'", "''") & "'"
            dtHoldData = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(dtHoldData) Then
                cfCheckNotification = dtHoldData
            Else
                cfCheckNotification = Nothing
            End If
        Catch Exp As Exception

            cfCheckNotification = Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Adds one notification setting for a workflow state if none exists yet for the same workflow,
    ''' state, channel and mode group. It returns 1 after a commit and 0 otherwise, with the reason
    ''' written to strLVErrMsg.
    ''' </summary>
    Public Function cfInsertStateNotification( _
ByVal strSTATEID As String, _
ByVal strWORKFLOWID As String, _
ByVal numOnComplete As Integer, _
ByVal numOnRepeate As Integer, _
ByVal numCustomer As Integer, _
ByVal strEMAILADDRESS As String, _
ByVal strMAILBODY As String, _
ByVal strMAILSUBJECT As String, _
ByVal strMAILATTACHMENT As String, _
ByVal intMailSMS As Integer, _
ByVal strMessageMode As String, _
ByVal numLVInsertTransID As Decimal, _
ByVal dtLVInsertDate As String, _
ByRef strLVErrMsg As String) As Integer

        Dim strSQL As String
        Dim drNotificationDetails As DataRow
        Try
            ' The duplicate check and the insert both run inside this transaction, so every exit
            ' after this point rolls back or commits.
            objDataObject.BeginTransaction()
            ' The duplicate check covers only the mode group the new row will join, and every mode
            ' other than the exact string 'Approval' counts as one group. The comparison is not
            ' trimmed here, so ' Approval' with a leading space takes the non-approval branch,
            ' whereas the update method trims first.
            If strMessageMode <> "Approval" Then
                strSQL = "select count(1) CNT from CONFSYS.WORKFLOW_STATE_NOTIFICATION where TXT_STATE_ID = '" & Replace(strSTATEID, "'", "''") & "' and NUM_MAILSMS=" & intMailSMS & " and  TXT_WORKFLOW_ID ='" & Replace(strWORKFLOWID, "'", "''") & "' and TXT_MESSAGE_MODE <> 'Approval'"
            Else
                strSQL = "select count(1) CNT from CONFSYS.WORKFLOW_STATE_NOTIFICATION where TXT_STATE_ID = '" & Replace(strSTATEID, "'", "''") & "' and NUM_MAILSMS=" & intMailSMS & " and  TXT_WORKFLOW_ID ='" & Replace(strWORKFLOWID, "'", "''") & "' and TXT_MESSAGE_MODE = 'Approval'"
            End If

            ' A count query without grouping yields exactly one row, so a Nothing row is handled
            ' as a failed query and reported with a generic message.
            drNotificationDetails = objDataObject.getSQLDataRow(strSQL)
            If Not IsNothing(drNotificationDetails) Then
                ' Only a zero count allows the insert. For example, an existing non-approval row
                ' with NUM_MAILSMS=1 for the same workflow and state blocks a second one, but an
                ' 'Approval' row with the same keys can still be added.
                If drNotificationDetails("CNT") = 0 Then
                    ' DAT_INSERT_DATE is parsed by TO_DATE with the mask DD/MM/YYYY HH24:MI:SS, so
                    ' dtLVInsertDate must be a day-first string with a 24-hour time. Any other
                    ' layout makes the statement fail and the transaction roll back. The mode text
                    ' is stored exactly as passed.
                    strSQL = "insert into CONFSYS.WORKFLOW_STATE_NOTIFICATION (TXT_WORKFLOW_ID,TXT_STATE_ID,NUM_ONCOMPLETE,NUM_ONREPEATE,NUM_IS_CUSTOMER," & _
                             "TXT_TO_MAILID,TXT_MESSAGE_BODY,TXT_SUBJECT,TXT_ATTACHMENT_DOC,NUM_MAILSMS,TXT_MESSAGE_MODE,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE) values('" & _
                             Replace(strWORKFLOWID, "'", "''") & "','" & _
                             Replace(strSTATEID, "'", "''") & "'," & _
                             numOnComplete & "," & _
                             numOnRepeate & "," & _
                             numCustomer & ",'" & _
                             Replace(strEMAILADDRESS, "'", "''") & "','" & _
                             Replace(strMAILBODY, "'", "''") & "','" & _
                             Replace(strMAILSUBJECT, "'", "''") & "','" & _
                             Replace(strMAILATTACHMENT, "'", "''") & "'," & _
                             intMailSMS & ",'" & _
                             Replace(strMessageMode, "'", "''") & "'," & _
                             numLVInsertTransID & "," & _
                             "TO_DATE('" & Replace(dtLVInsertDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS'))"
                    objDataObject.ExecuteSQL(strSQL)
                    ' Success is judged only by objDataObject.ErrorMessage being empty after
                    ' ExecuteSQL, and a non-empty message is copied out after the rollback.
                    If objDataObject.ErrorMessage = "" Then
                        objDataObject.CommitTransaction()
                        Return 1
                    Else
                        objDataObject.RollBackTransaction()
                        strLVErrMsg = objDataObject.ErrorMessage
                        Return 0
                    End If
                Else
                    ' A duplicate leaves the table untouched, and the rollback only closes the
                    ' transaction opened above.
                    objDataObject.RollBackTransaction()
                    strLVErrMsg = "This combination already exists"
                    Return 0
                End If
            Else
                objDataObject.RollBackTransaction()
                strLVErrMsg = "Error in workflow selection"
                Return 0
            End If
        Catch Exp As Exception
            ' Any exception, whether raised by the data object or by the late-bound CNT
            ' comparison, rolls back and returns 0 with the exception text in strLVErrMsg.
            objDataObject.RollBackTransaction()
            strLVErrMsg = Exp.Message
            Return 0
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Lists every configured notification row for one channel, joined to workflow_master for the
    ''' workflow name and to workflow_state_master for the state display name. Rows without a
    ''' matching master row are dropped by these inner joins, and failures return Nothing.
    ''' </summary>
    Public Function cfGetStateNotificationDetailsDataTable( _
ByVal intMailSMS As Integer) As DataTable

        Dim strSQL As String
        Dim dtHoldData As DataTable = Nothing
        Try
            ' Only 0 selects NUM_MAILSMS=0, and any other value, such as 2 or -1, selects
            ' NUM_MAILSMS=1.
            If intMailSMS = 0 Then
                strSQL = "SELECT t1.txt_workflow_id, t4.txt_workflow_name, t1.txt_state_id,t2.txt_state_display_name, t1.num_oncomplete, t1.num_onrepeate,t1.num_is_customer, t1.txt_to_mailid,t1.TXT_MESSAGE_BODY,t1.TXT_SUBJECT,t1.TXT_ATTACHMENT_DOC,t1.TXT_MESSAGE_MODE FROM confsys.workflow_state_notification t1,confsys.workflow_state_master t2,confsys.workflow_master t4 WHERE t1.NUM_MAILSMS=0 and t1.txt_workflow_id = t4.txt_workflow_id AND t1.txt_state_id = t2.txt_state_id"
            Else
                strSQL = "SELECT t1.txt_workflow_id, t4.txt_workflow_name, t1.txt_state_id,t2.txt_state_display_name, t1.num_oncomplete, t1.num_onrepeate,t1.num_is_customer, t1.txt_to_mailid,t1.TXT_MESSAGE_BODY,t1.TXT_SUBJECT,t1.TXT_ATTACHMENT_DOC,t1.TXT_MESSAGE_MODE FROM confsys.workflow_state_notification t1,confsys.workflow_state_master t2,confsys.workflow_master t4 WHERE t1.NUM_MAILSMS=1 and t1.txt_workflow_id = t4.txt_workflow_id AND t1.txt_state_id = t2.txt_state_id"
            End If
            dtHoldData = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(dtHoldData) Then
                cfGetStateNotificationDetailsDataTable = dtHoldData
            Else
                cfGetStateNotificationDetailsDataTable = Nothing
            End If
        Catch Exp As Exception
            cfGetStateNotificationDetailsDataTable = Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Overwrites every setting of the existing row matched by workflow id, state id, NUM_MAILSMS
    ''' and mode group, and stamps the modify transaction id and date. NUM_MAILSMS is set to the
    ''' same value it is matched on, so a row never moves to the other channel here.
    ''' </summary>
    Public Function cfUpdateWorkflowStateNotification( _
ByVal strSTATEID As String, _
ByVal strWORKFLOWID As String, _
ByVal numOnComplete As Integer, _
ByVal numOnRepeate As Integer, _
ByVal numCustomer As Integer, _
ByVal strEMAILADDRESS As String, _
ByVal strMAILBODY As String, _
ByVal strMAILSUBJECT As String, _
ByVal strMAILATTACHMENT As String, _
ByVal intMailSMS As Integer, _
ByVal strMessageMode As String, _
ByVal numLVModifyTransID As Decimal, _
ByVal dtLVModifyDate As String, _
ByRef strLVErrMsg As String) As Integer

        Dim strSQL As String
        Try
            objDataObject.BeginTransaction()
            ' Trim decides only the branch, and the untrimmed strMessageMode is what gets written
            ' to TXT_MESSAGE_MODE.
            If Trim(strMessageMode) <> "Approval" Then
                strSQL = "update CONFSYS.WORKFLOW_STATE_NOTIFICATION" & _
                         " set NUM_ONCOMPLETE = " & numOnComplete & _
                         " ,NUM_ONREPEATE = " & numOnRepeate & _
                         " ,NUM_IS_CUSTOMER = " & numCustomer & _
                         ",TXT_TO_MAILID = '" & Replace(strEMAILADDRESS, "'", "''") & _
                         "',TXT_MESSAGE_BODY = '" & Replace(strMAILBODY, "'", "''") & _
                         "',TXT_SUBJECT = '" & Replace(strMAILSUBJECT, "'", "''") & _
                         "',TXT_ATTACHMENT_DOC = '" & Replace(strMAILATTACHMENT, "'", "''") & _
                         "',TXT_MESSAGE_MODE='" & Replace(strMessageMode, "'", "''") & _
                         "',NUM_MAILSMS=" & intMailSMS & _
                         ",NUM_MODIFY_TRANS_ID=" & numLVModifyTransID & _
                         " , DAT_MODIFY_DATE=TO_DATE('" & Replace(dtLVModifyDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS')" & _
                         " WHERE txt_state_id ='" & Replace(strSTATEID, "'", "''") & _
                         "' AND NUM_MAILSMS=" & intMailSMS & _
                         " AND txt_workflow_id ='" & Replace(strWORKFLOWID, "'", "''") & _
                            "' AND TXT_MESSAGE_MODE <> 'Approval' "
            Else
                strSQL = "update CONFSYS.WORKFLOW_STATE_NOTIFICATION" & _
                         " set NUM_ONCOMPLETE = " & numOnComplete & _
                         " ,NUM_ONREPEATE = " & numOnRepeate & _
                         " ,NUM_IS_CUSTOMER = " & numCustomer & _
                         ",TXT_TO_MAILID = '" & Replace(strEMAILADDRESS, "'", "''") & _
                         "',TXT_MESSAGE_BODY = '" & Replace(strMAILBODY, "'", "''") & _
                         "',TXT_SUBJECT = '" & Replace(strMAILSUBJECT, "'", "''") & _
                         "',TXT_ATTACHMENT_DOC = '" & Replace(strMAILATTACHMENT, "'", "''") & _
                         "',TXT_MESSAGE_MODE='" & Replace(strMessageMode, "'", "''") & _
                         "',NUM_MAILSMS=" & intMailSMS & _
                         ",NUM_MODIFY_TRANS_ID=" & numLVModifyTransID & _
                         " , DAT_MODIFY_DATE=TO_DATE('" & Replace(dtLVModifyDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS')" & _
                         " WHERE txt_state_id ='" & Replace(strSTATEID, "'", "''") & _
                         "' AND NUM_MAILSMS=" & intMailSMS & _
                         " AND txt_workflow_id ='" & Replace(strWORKFLOWID, "'", "''") & _
                            "' AND TXT_MESSAGE_MODE = 'Approval' "
            End If
            ' The outcome depends only on ErrorMessage. An update whose WHERE clause matches no
            ' row still commits and returns 1 unless the data object reports an error.
            objDataObject.ExecuteSQL(strSQL)
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            Else
                objDataObject.CommitTransaction()
                Return 1
            End If

        Catch Exp As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = Exp.Message
            Return 0
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Deletes the non-approval notification for one channel. Unlike the insert and update,
    ''' strSTATEID and strWORKFLOWID here carry the state display name and the workflow name, which
    ''' the subqueries resolve to ids.
    ''' </summary>
    Public Function cfDeleteStateNotification( _
ByVal strSTATEID As String, _
ByVal strWORKFLOWID As String, _
ByVal numMAILSMS As Integer, _
ByRef strLVErrMsg As String) As Integer

        Dim strSQL As String
        Try
            objDataObject.BeginTransaction()
            ' Both subqueries are compared with =, so Oracle raises an error if a name matches
            ' more than one master row, which leads to a rollback and 0. If a name matches no row,
            ' the subquery yields NULL, nothing is deleted, and 1 is still returned when no error
            ' is reported.
            strSQL = "DELETE confsys.workflow_state_notification WHERE NUM_MAILSMS=" & numMAILSMS & " and txt_state_id =" & _
                     "(select txt_state_id from workflow_state_master where workflow_state_master.TXT_STATE_DISPLAY_NAME='" & _
                        Replace(strSTATEID, "'", "''") & "') AND TXT_MESSAGE_MODE <> 'Approval' AND  txt_workflow_id =" & _
                     "(select txt_workflow_id from workflow_master where workflow_master.TXT_WORKFLOW_NAME='" & Replace(strWORKFLOWID, "'", "''") & "')"
            objDataObject.ExecuteSQL(strSQL)
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            Else
                objDataObject.CommitTransaction()
                Return 1
            End If

        Catch Exp As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = Exp.Message
            Return 0
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Mirrors cfDeleteStateNotification but removes only the 'Approval' row, again taking the
    ''' state display name and workflow name rather than ids.
    ''' </summary>
    Public Function cfDeleteStateApprovalNotification( _
ByVal strSTATEID As String, _
ByVal strWORKFLOWID As String, _
ByVal numMAILSMS As Integer, _
ByRef strLVErrMsg As String) As Integer

        Dim strSQL As String
        Try
            objDataObject.BeginTransaction()
            strSQL = "DELETE confsys.workflow_state_notification WHERE NUM_MAILSMS=" & numMAILSMS & " and txt_state_id =" & _
                     "(select txt_state_id from workflow_state_master where workflow_state_master.TXT_STATE_DISPLAY_NAME='" & _
                        Replace(strSTATEID, "'", "''") & "') AND TXT_MESSAGE_MODE = 'Approval' AND txt_workflow_id =" & _
                     "(select txt_workflow_id from workflow_master where workflow_master.TXT_WORKFLOW_NAME='" & Replace(strWORKFLOWID, "'", "''") & "')"
            objDataObject.ExecuteSQL(strSQL)
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            Else
                objDataObject.CommitTransaction()
                Return 1
            End If

        Catch Exp As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = Exp.Message
            Return 0
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Returns the TXT_EMAIL rows for one user id, giving an empty table for an unknown user. When
    ''' the data object returns Nothing, the function result is never assigned and so is Nothing,
    ''' and exceptions also give Nothing.
    ''' </summary>
    Public Function cfGetUserMailID(ByVal strUserID As String) As DataTable

        Dim strSQL As String
        Dim dtHoldData As DataTable
        Try
            strSQL = "Select TXT_EMAIL from confsys.CNFGTR_USER_DTLS t1 " & _
                     "where t1.USERID='" & Replace(strUserID, "'", "''") & "'"
            dtHoldData = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(dtHoldData) Then
                cfGetUserMailID = dtHoldData
            Else
            End If

        Catch Exp As Exception
            cfGetUserMailID = Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Finds the proposals linked to a workflow GUID through workflow_linkid_mapping, keeping only
    ''' links whose state exists in workflow_state_master. For each one it returns the reference
    ''' number and reference date, plus PROD_INDX from the transaction row with the same id.
    ''' </summary>
    Public Function cfGetProposalDetails(ByVal strWorkFlowGuid As String) As DataTable

        Dim strSQL As String
        Dim dtHoldData As DataTable
        Try
            ' The inner aliases t1 and t2 are scoped to the subquery and there mean the mapping
            ' and state tables, not the outer proposal and transaction tables.
            strSQL = "select t1.NUM_REFERENCE_NUMBER,t1.DAT_REFERENCE_DATE,t2.PROD_INDX" & _
" from GEN_PROP_INFORMATION_TAB t1,CNFGTR_D_ALL_TRANSACTIONS t2" & _
" where t1.NUM_REFERENCE_NUMBER=t2.TRANS_ID AND t1.NUM_REFERENCE_NUMBER in" & _
 " (SELECT t1.txt_link_id FROM workflow_linkid_mapping t1, workflow_state_master t2 WHERE " & _
 "t1.txt_link_id_state = t2.txt_state_id AND t1.txt_workflow_guid = '" & Replace(strWorkFlowGuid, "'", "''") & "')"
            dtHoldData = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(dtHoldData) Then
                cfGetProposalDetails = dtHoldData
            Else
            End If

        Catch Exp As Exception
            ' Unlike most lookups here, failures are rethrown to the caller instead of becoming
            ' Nothing.
            Throw Exp
        Finally
        End Try
    End Function


    ''' <summary>
    ''' Fetches the non-approval notification rows for the named state within the workflow that the
    ''' transaction strWorkFlowGuid runs under. The state is matched on txt_state_name, not on its
    ''' id or display name, and the GUID is matched against WORKFLOW_TRANSACTION.TXT_WF_TRANS_ID.
    ''' </summary>
    Public Function cfGetStateNotificationDetails(ByVal strWorkFlowGuid As String, ByVal strWorkFlowStateID As String, ByVal numIsMailSms As Integer) As DataTable

        Dim strSQL As String
        Dim dtHoldData As DataTable
        Try
            ' As in the list query, 0 selects channel 0 and any other value selects channel 1.
            If numIsMailSms = 0 Then
                ' The state subquery uses =, so a state name shared by several master rows makes
                ' the query fail and the method return Nothing.
                strSQL = "SELECT t1.TXT_WORKFLOW_ID,t1.TXT_STATE_ID,t1.NUM_MAILSMS,t1.NUM_ONCOMPLETE,t1.NUM_ONREPEATE,t1.NUM_IS_CUSTOMER," & _
             "t1.TXT_TO_MAILID,t1.TXT_MESSAGE_BODY,t1.TXT_SUBJECT,t1.TXT_ATTACHMENT_DOC,t1.TXT_MESSAGE_MODE" & _
             " from  confsys.workflow_state_notification t1 WHERE  t1.txt_state_id = " & _
            "(SELECT txt_state_id FROM confsys.workflow_state_master t2 WHERE t2.txt_state_name ='" & Replace(strWorkFlowStateID, "'", "''") & "')" & _
            " AND t1.NUM_MAILSMS=0 AND t1.txt_workflow_id in (select TXT_WORKFLOW_ID from WORKFLOW_TRANSACTION t3 " & _
            "WHERE t3.TXT_WF_TRANS_ID='" & Replace(strWorkFlowGuid, "'", "''") & "') AND TXT_MESSAGE_MODE <> 'Approval'"
            Else
                strSQL = "SELECT t1.TXT_WORKFLOW_ID,t1.TXT_STATE_ID,t1.NUM_MAILSMS,t1.NUM_ONCOMPLETE,t1.NUM_ONREPEATE,t1.NUM_IS_CUSTOMER," & _
             "t1.TXT_TO_MAILID,t1.TXT_MESSAGE_BODY,t1.TXT_SUBJECT,t1.TXT_ATTACHMENT_DOC,t1.TXT_MESSAGE_MODE" & _
             " from  confsys.workflow_state_notification t1 WHERE  t1.txt_state_id = " & _
            "(SELECT txt_state_id FROM confsys.workflow_state_master t2 WHERE t2.txt_state_name ='" & Replace(strWorkFlowStateID, "'", "''") & "')" & _
            " AND t1.NUM_MAILSMS=1 AND t1.txt_workflow_id in (select TXT_WORKFLOW_ID from WORKFLOW_TRANSACTION t3 " & _
            "WHERE t3.TXT_WF_TRANS_ID='" & Replace(strWorkFlowGuid, "'", "''") & "') AND TXT_MESSAGE_MODE <> 'Approval'"
            End If
            dtHoldData = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(dtHoldData) Then
                cfGetStateNotificationDetails = dtHoldData
            Else
            End If

        Catch Exp As Exception
            cfGetStateNotificationDetails = Nothing
        Finally
        End Try
    End Function


    ''' <summary>
    ''' Approval counterpart of cfGetStateNotificationDetails with the same matching rules. It
    ''' differs only in requiring TXT_MESSAGE_MODE = 'Approval' and in rethrowing exceptions instead
    ''' of returning Nothing.
    ''' </summary>
    Public Function cfGetStateNotificationDetailsForApproval(ByVal strWorkFlowGuid As String, ByVal strWorkFlowStateID As String, ByVal numIsMailSms As Integer) As DataTable

        Dim strSQL As String
        Dim dtHoldData As DataTable
        Try
            If numIsMailSms = 0 Then
                strSQL = "SELECT t1.TXT_WORKFLOW_ID,t1.TXT_STATE_ID,t1.NUM_MAILSMS,t1.NUM_ONCOMPLETE,t1.NUM_ONREPEATE,t1.NUM_IS_CUSTOMER," & _
             "t1.TXT_TO_MAILID,t1.TXT_MESSAGE_BODY,t1.TXT_SUBJECT,t1.TXT_ATTACHMENT_DOC,t1.TXT_MESSAGE_MODE" & _
             " from  confsys.workflow_state_notification t1 WHERE  t1.txt_state_id = " & _
            "(SELECT txt_state_id FROM confsys.workflow_state_master t2 WHERE t2.txt_state_name ='" & Replace(strWorkFlowStateID, "'", "''") & "')" & _
            " AND t1.NUM_MAILSMS=0 AND t1.txt_workflow_id in (select TXT_WORKFLOW_ID from WORKFLOW_TRANSACTION t3 " & _
            "WHERE t3.TXT_WF_TRANS_ID='" & Replace(strWorkFlowGuid, "'", "''") & "') AND TXT_MESSAGE_MODE = 'Approval'"
            Else
                strSQL = "SELECT t1.TXT_WORKFLOW_ID,t1.TXT_STATE_ID,t1.NUM_MAILSMS,t1.NUM_ONCOMPLETE,t1.NUM_ONREPEATE,t1.NUM_IS_CUSTOMER," & _
             "t1.TXT_TO_MAILID,t1.TXT_MESSAGE_BODY,t1.TXT_SUBJECT,t1.TXT_ATTACHMENT_DOC,t1.TXT_MESSAGE_MODE" & _
             " from  confsys.workflow_state_notification t1 WHERE  t1.txt_state_id = " & _
            "(SELECT txt_state_id FROM confsys.workflow_state_master t2 WHERE t2.txt_state_name ='" & Replace(strWorkFlowStateID, "'", "''") & "')" & _
            " AND t1.NUM_MAILSMS=1 AND t1.txt_workflow_id in (select TXT_WORKFLOW_ID from WORKFLOW_TRANSACTION t3 " & _
            "WHERE t3.TXT_WF_TRANS_ID='" & Replace(strWorkFlowGuid, "'", "''") & "') AND TXT_MESSAGE_MODE = 'Approval'"
            End If
            dtHoldData = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(dtHoldData) Then
                cfGetStateNotificationDetailsForApproval = dtHoldData
            Else
            End If

        Catch Exp As Exception
            Throw Exp
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns the customer's TXT_EMAIL and TXT_MOBILE for a proposal by joining GENMST_CUSTOMER on
    ''' the proposal's TXT_CUSTOMER_ID. No row comes back if the proposal or its customer is
    ''' missing, and exceptions propagate to the caller.
    ''' </summary>
    Public Function cfGetCustomerEmail(ByVal strProposalNum As String) As DataTable

        Dim strSQL As String
        Dim dtHoldData As DataTable
        Try
            strSQL = "select t1.TXT_EMAIL,t1.TXT_MOBILE from GENMST_CUSTOMER t1, GEN_PROP_INFORMATION_TAB t2" & _
                     " where t1.TXT_CUSTOMER_CD=t2.TXT_CUSTOMER_ID AND t2.NUM_REFERENCE_NUMBER='" & Replace(strProposalNum, "'", "''") & "'"
            dtHoldData = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(dtHoldData) Then
                cfGetCustomerEmail = dtHoldData
            Else
            End If

        Catch Exp As Exception
            Throw Exp
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns the quotation, policy and cover note number columns of one proposal, leaving the
    ''' caller to judge from which are filled whether a document exists. An empty table means the
    ''' proposal was not found, and Nothing means the query failed.
    ''' </summary>
    Public Function cfCheckDocumentExist(ByVal strProposalNum As String) As DataTable

        Dim strSQL As String
        Dim dtHoldData As DataTable
        Try
            strSQL = "SELECT t1.txt_quotation_number, t1.txt_policy_no_char, t1.num_polciy_no," & _
                     "t1.num_covernote_no, t1.txt_covernote_no " & _
                     "FROM gen_prop_information_tab t1 WHERE " & _
                     "t1.num_reference_number = '" & Replace(strProposalNum, "'", "''") & "'"
            dtHoldData = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(dtHoldData) Then
                cfCheckDocumentExist = dtHoldData
            Else
            End If

        Catch Exp As Exception
            cfCheckDocumentExist = Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns the policy number text of the newer proposal that CNFGTR_TRAN_STAT_HIST records as
    ''' following this one, where TRANSACTION_ID_OLD holds the given proposal number.
    ''' </summary>
    Public Function cfCheckEndorsementPolicy(ByVal strProposalNum As String) As DataTable

        Dim strSQL As String
        Dim dtHoldData As DataTable
        Try
            ' The history subquery uses =, so two history rows with the same old id make the query
            ' fail and the method return Nothing. No history row gives an empty table.
            strSQL = "Select t1.TXT_POLICY_NO_CHAR from GEN_PROP_INFORMATION_TAB t1" & _
" WHERE t1.NUM_REFERENCE_NUMBER=(SELECT t2.TRANSACTION_ID FROM CNFGTR_TRAN_STAT_HIST" & _
" t2 where t2.TRANSACTION_ID_OLD='" & Replace(strProposalNum, "'", "''") & "')"
            dtHoldData = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(dtHoldData) Then
                cfCheckEndorsementPolicy = dtHoldData
            Else
            End If

        Catch Exp As Exception
            cfCheckEndorsementPolicy = Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Collects the notification settings of the states that workflow_comp_state_dep_rule lists as
    ''' dependents of the named state in this transaction's workflow. Each txt_comp_state_dep_id is
    ''' joined to the notification row of the same workflow. No NUM_MAILSMS or mode filter is
    ''' applied, so both channels and both modes come back, and neither of those columns is
    ''' selected.
    ''' </summary>
    Public Function cfGetCompleteStateDetails(ByVal strWorkFlowGuid As String, ByVal strWorkFlowStateID As String) As DataTable

        Dim strSQL As String
        Dim dtHoldData As DataTable
        Try
            ' The workflow id is resolved twice from the same GUID: once through
            ' ins.workflow_transaction inside the rule subquery, and once through the unqualified
            ' WORKFLOW_TRANSACTION in the outer filter.
            strSQL = "select t1.TXT_WORKFLOW_ID,t1.TXT_STATE_ID,t1.NUM_ONCOMPLETE,t1.NUM_ONREPEATE,t1.NUM_IS_CUSTOMER," & _
                     "t1.TXT_TO_MAILID,t1.TXT_MESSAGE_BODY,t1.TXT_SUBJECT,t1.TXT_ATTACHMENT_DOC" & _
                     " from confsys.WORKFLOW_STATE_NOTIFICATION t1,(SELECT txt_comp_state_dep_id" & _
                     " FROM confsys.workflow_comp_state_dep_rule WHERE txt_state_id = (SELECT txt_state_id " & _
                     "FROM confsys.workflow_state_master WHERE txt_state_name = '" & Replace(strWorkFlowStateID, "'", "''") & _
                     "') AND txt_workflow_id = (SELECT txt_workflow_id FROM ins.workflow_transaction WHERE " & _
                        "txt_wf_trans_id = '" & Replace(strWorkFlowGuid, "'", "''") & "'))t2" & _
                     " where t1.TXT_STATE_ID=t2.txt_comp_state_dep_id and t1.TXT_WORKFLOW_ID=(select TXT_WORKFLOW_ID" & _
                     " from WORKFLOW_TRANSACTION t3 WHERE t3.TXT_WF_TRANS_ID='" & Replace(strWorkFlowGuid, "'", "''") & "')"
            dtHoldData = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(dtHoldData) Then
                cfGetCompleteStateDetails = dtHoldData
            Else
            End If

        Catch Exp As Exception
            cfGetCompleteStateDetails = Nothing
        Finally
        End Try
    End Function

#End Region


End Class
