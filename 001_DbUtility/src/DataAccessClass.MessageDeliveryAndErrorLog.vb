' Builds Oracle SQL for message delivery status, workflow lookups and workflow error logging,
' doubling single quotes in every embedded value before passing the text to the shared
' objDataObject. Each write method wraps one statement in BeginTransaction and then reads
' objDataObject.ErrorMessage after ExecuteSQL. A non-empty message or an exception rolls back,
' copies the message into the ByRef argument and returns 0; otherwise the method commits and
' returns 1. Most read methods return the DataTable from getSQLDataTable, or Nothing on an
' exception, while cfGetProposalStatus, cfGetAssemblyInfoStatus and the two error-log subs pass
' exceptions on. Several methods accept either a 36-character workflow GUID or a transaction id
' and choose the column by the argument's length.
Option Explicit On

Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports DateDll.Date_Validation
Imports LoggingUtility.LogFile
''' <summary>
''' class containing DB related methods
''' </summary>
Partial Public Class DataAccessClass



    ''' <summary>
    ''' Marks the mail status row for this recipient, sender and send time as sent ('S'), whatever
    ''' its current flag. strDtTime must fit the DD/MM/YYYY HH:MI:SS AM mask, which is a 12-hour
    ''' clock with a meridian, so "02:30:05 PM" stands for 14:30:05 and "14:30:05" does not fit. The
    ''' method returns 1 whenever no error is reported, even if no row matched.
    ''' </summary>
    Function cfUpdateServiceFailureMail(ByVal strToAddress As String, ByVal strFromAddress As String, ByVal strDtTime As String, ByRef strLVErrMsg As String) As Integer
        Try
            ' The transaction covers only this one statement, and both failure paths below roll it
            ' back, so a failed call leaves no pending change.
            objDataObject.BeginTransaction()
            Dim strSQL As String = "update email_sms_status t1 set t1.IS_SUCCESS='S' where t1.TXT_MESSAGE_TO='" & Replace(strToAddress, "'", "''") & "' and t1.TXT_MESSAGE_FROM='" & Replace(strFromAddress, "'", "''") & "' and t1.DT_TIME=TO_DATE('" & Replace(strDtTime, "'", "''") & "','DD/MM/YYYY HH:MI:SS AM') and t1.IS_MAIL_SMS='M'"
            objDataObject.ExecuteSQL(strSQL)
            ' Failures reported through ErrorMessage take this path and exceptions take the Catch;
            ' both end with a rollback, the message in strLVErrMsg and a return of 0.
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            objDataObject.CommitTransaction()
            Return 1
        Catch ex As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            Return 0
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Deletes the mail status row for the same recipient, sender and time, but only while it is
    ''' still flagged failed ('F'). A row already set to 'S' by cfUpdateServiceFailureMail is left
    ''' in place.
    ''' </summary>
    Function cfDeleteServiceFailureMail(ByVal strToAddress As String, ByVal strFromAddress As String, ByVal strDtTime As String, ByRef strLVErrMsg As String) As Integer
        Try
            objDataObject.BeginTransaction()
            Dim strSQL As String = "delete from email_sms_status t1 where t1.IS_SUCCESS='F' and t1.TXT_MESSAGE_TO='" & Replace(strToAddress, "'", "''") & "' and t1.TXT_MESSAGE_FROM='" & Replace(strFromAddress, "'", "''") & "' and t1.DT_TIME=TO_DATE('" & Replace(strDtTime, "'", "''") & "','DD/MM/YYYY HH:MI:SS AM') and t1.IS_MAIL_SMS='M'"
            objDataObject.ExecuteSQL(strSQL)
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            objDataObject.CommitTransaction()
            Return 1
        Catch ex As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            Return 0
        Finally

        End Try
    End Function

    ''' <summary>
    ''' SMS counterpart of cfUpdateServiceFailureMail, working on rows tagged IS_MAIL_SMS='S'. The
    ''' match uses only the recipient and the time, with no sender, so every SMS row to that
    ''' recipient at that second is marked sent.
    ''' </summary>
    Function cfUpdateServiceFailureSMS(ByVal strToAddress As String, ByVal strDtTime As String, ByRef strLVErrMsg As String) As Integer
        Try
            objDataObject.BeginTransaction()
            Dim strSQL As String = "update email_sms_status t1 set t1.IS_SUCCESS='S' where t1.TXT_MESSAGE_TO='" & Replace(strToAddress, "'", "''") & "' and t1.DT_TIME=TO_DATE('" & Replace(strDtTime, "'", "''") & "','DD/MM/YYYY HH:MI:SS AM') and t1.IS_MAIL_SMS='S'"
            objDataObject.ExecuteSQL(strSQL)
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            objDataObject.CommitTransaction()
            Return 1
        Catch ex As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            Return 0
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Removes failed ('F') SMS status rows for the recipient and time; as in the SMS update, the
    ''' sender plays no part in the match.
    ''' </summary>
    Function cfDeleteServiceFailureSMS(ByVal strToAddress As String, ByVal strDtTime As String, ByRef strLVErrMsg As String) As Integer
        Try
            objDataObject.BeginTransaction()
            Dim strSQL As String = "delete from email_sms_status t1 where t1.IS_SUCCESS='F' and  t1.TXT_MESSAGE_TO='" & Replace(strToAddress, "'", "''") & "' and t1.DT_TIME=TO_DATE('" & Replace(strDtTime, "'", "''") & "','DD/MM/YYYY HH:MI:SS AM') and t1.IS_MAIL_SMS='S'"
            objDataObject.ExecuteSQL(strSQL)
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            objDataObject.CommitTransaction()
            Return 1
        Catch ex As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            Return 0
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Stamps a custom ('C') message with the current time as its last-sent time. The subject,
    ''' body, delivery mode and old last-sent time must all equal the stored values exactly for the
    ''' row to be found. A match of zero rows still returns 1.
    ''' </summary>
    Function cfUpdateCustomMessage(ByVal strLastSentDate As String, ByVal strSubject As String, ByVal strMessageBody As String, ByVal strMessageDeliveryMode As String, ByRef strLVErrMsg As String) As Integer
        Try
            objDataObject.BeginTransaction()
            ' Date.Now is written as text in the DD/MM/YYYY HH:MI:SS AM mask. The row is found
            ' by its previous last-sent
            ' time, so strLastSentDate must be exactly the stored value in that same mask.
            Dim strSQL As String = "update EMAIL_SMS_MESSAGE t1 set t1.DAT_MESSAGE_LAST_SENT_TIME=TO_DATE('" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','DD/MM/YYYY HH:MI:SS AM') where t1.DAT_MESSAGE_LAST_SENT_TIME=TO_DATE('" & Replace(strLastSentDate, "'", "''") & "','DD/MM/YYYY HH:MI:SS AM') and t1.TXT_SUBJECT='" & Replace(strSubject, "'", "''") & "' and t1.TXT_MESSAGE_BODY='" & Replace(strMessageBody, "'", "''") & "' and t1.TXT_MESSAGE_DELIVERY_MODE='" & Replace(strMessageDeliveryMode, "'", "''") & "' and t1.TXT_MESSAGE_TYPE='C'"
            objDataObject.ExecuteSQL(strSQL)
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            objDataObject.CommitTransaction()
            Return 1
        Catch ex As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            Return 0
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Without strGrpName, joins the transaction's txt_user_id to the group-user table and returns
    ''' every grpid of that user. With strGrpName, returns USER_GROUP_NAME only if the transaction
    ''' already carries that group, so an empty table means the group does not match. Returns
    ''' Nothing on an exception, or when no table comes back, because the function then ends without
    ''' a Return.
    ''' </summary>
    Function cfGetOwnerGroupForWorlflow(ByVal strWorkFlowGuid As String, Optional ByVal strGrpName As String = "") As DataTable
        Try
            Dim objDataSet As DataTable
            Dim strSQL As String

            ' VB compares Nothing as equal to "", so a null group name also takes this first
            ' branch.
            If strGrpName = "" OrElse strGrpName Is Nothing Then
                ' A 36-character key, such as a hyphenated GUID, is looked up in
                ' TXT_WORKFLOW_GUID, and a key of any other length in TXT_WF_TRANS_ID. A Nothing
                ' key throws on .Length, and the Catch turns that into a return of Nothing.
                strSQL = "select t2.grpid from WORKFLOW_TRANSACTION t1,confsys.CNFGTR_GRP_USER t2 where t1.txt_user_id=t2.userid and t1." & IIf(strWorkFlowGuid.Length = 36, "TXT_WORKFLOW_GUID", "TXT_WF_TRANS_ID") & "='" & Replace(strWorkFlowGuid, "'", "''") & "'"
            Else
                strSQL = "select USER_GROUP_NAME from WORKFLOW_TRANSACTION WHERE " & IIf(strWorkFlowGuid.Length = 36, "TXT_WORKFLOW_GUID", "TXT_WF_TRANS_ID") & "='" & Replace(strWorkFlowGuid, "'", "''") & "' AND USER_GROUP_NAME ='" & Replace(strGrpName, "'", "''") & "'"
            End If
            objDataSet = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(objDataSet) Then
                Return objDataSet
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the LOB id from the notification table, matching on the GUID column only, so a short
    ''' transaction id finds no rows here.
    ''' </summary>
    Function cfGetLobIdForWF(ByVal strWorkFlowGuid As String) As DataTable
        Try
            Dim objDataSet As DataTable
            Dim strSQL As String

            strSQL = "select t1.txtlob_id from WORKFLOW_NOTIFICATION_TRANS t1 where t1.TXT_WORKFLOW_GUID='" + Replace(strWorkFlowGuid, "'", "''") + "'"
            objDataSet = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(objDataSet) Then
                Return objDataSet
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function cfGetLobForUserGroup(ByVal strUserGroup As String) As DataTable
        Try
            Dim objDataSet As DataTable
            Dim strSQL As String

            ' Upper is applied to both sides, so the group is compared case-insensitively and
            ' "Admin" and "ADMIN" return the same distinct LOB list.
            strSQL = "SELECT DISTINCT(T1.TXTLOB_ID) FROM CONFSYS.WORKFLOW_LOB_GRP_WORKFLOW_MAP T1 WHERE Upper(T1.TXT_GRP_ID)=Upper('" + Replace(strUserGroup, "'", "''") + "')"
            objDataSet = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(objDataSet) Then
                Return objDataSet
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lists the distinct process ids mapped to the group across all LOBs; the overload below
    ''' limits the same query to one LOB.
    ''' </summary>
    Function cfGetProcessForUserGroup(ByVal strUserGroup As String) As DataTable
        Try
            Dim objDataSet As DataTable
            Dim strSQL As String

            strSQL = "SELECT DISTINCT(T1.TXT_PROCESS_ID) FROM CONFSYS.WORKFLOW_LOB_GRP_WORKFLOW_MAP T1 WHERE Upper(T1.TXT_GRP_ID)=Upper('" + Replace(strUserGroup, "'", "''") + "')"
            objDataSet = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(objDataSet) Then
                Return objDataSet
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Function cfGetProcessForUserGroup(ByVal strUserGroup As String, ByVal strTXTLOB_ID As String) As DataTable
        Try
            Dim objDataSet As DataTable
            Dim strSQL As String

            ' Unlike the group, TXTLOB_ID is compared as given, so the LOB id must match the
            ' stored value's case.
            strSQL = "SELECT DISTINCT(T1.TXT_PROCESS_ID) FROM CONFSYS.WORKFLOW_LOB_GRP_WORKFLOW_MAP T1 WHERE Upper(T1.TXT_GRP_ID)=Upper('" + Replace(strUserGroup, "'", "''") + "') AND TXTLOB_ID='" + Replace(strTXTLOB_ID, "'", "''") + "'"
            objDataSet = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(objDataSet) Then
                Return objDataSet
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the STATUS of the trimmed transaction id, or "" when no row exists or the first
    ''' row's status is null or empty. A database error reported through ErrorMessage is raised as
    ''' an exception and, like any other exception, reaches the caller.
    ''' </summary>
    Function cfGetProposalStatus(ByVal strLVProposalNum As String) As String
        Dim objDataset As DataTable
        Dim strStatus As String = ""
        Try
            Dim strSQL As String = "SELECT STATUS FROM INS.CNFGTR_D_ALL_TRANSACTIONS WHERE TRANS_ID='" + Replace(strLVProposalNum.Trim, "'", "''") + "'"
            objDataset = objDataObject.getSQLDataTable(strSQL)
            If objDataObject.ErrorMessage <> "" Then Throw New Exception(objDataObject.ErrorMessage)
            If Not IsNothing(objDataset) AndAlso objDataset.Rows.Count > 0 Then
                ' The DBNull test comes first and AndAlso stops on it, so a null value never
                ' reaches the string comparison.
                If Not IsDBNull(objDataset.Rows(0).Item(0)) AndAlso objDataset.Rows(0).Item(0) <> "" Then
                    strStatus = Convert.ToString(objDataset.Rows(0).Item(0))
                End If
            End If
            Return strStatus
        Catch ex As Exception
            ' On an exception the error goes back to the caller.
            Throw
        End Try
    End Function


    ''' <summary>
    ''' Returns the distinct TXT_BACK_NOTIF_REQD values configured for the workflow; more than one
    ''' row means the workflow's config rows hold different flags.
    ''' </summary>
    Public Function cfGetNotificationStatusForWF(ByVal strWorkFlowID As String) As DataTable
        Try
            Dim objDataSet As DataTable
            Dim strSQL As String

            strSQL = "select distinct(t1.TXT_BACK_NOTIF_REQD) from confsys.WORKFLOW_NOTIFICATION_CONFIG t1 where t1.TXT_WORKFLOW_ID='" + Replace(strWorkFlowID, "'", "''") + "'"
            objDataSet = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(objDataSet) Then
                Return objDataSet
            End If

        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function cfUpdateNotifReqForWF(ByVal strWFId As String, ByVal strWFNotifReq As String, ByRef strLVErrMsg As String) As Integer
        Try
            objDataObject.BeginTransaction()
            ' No other filter applies, so every config row of the workflow id receives the new
            ' flag. After a successful call, cfGetNotificationStatusForWF returns a single
            ' distinct value.
            Dim strSQL As String = "update confsys.WORKFLOW_NOTIFICATION_CONFIG t1 set t1.TXT_BACK_NOTIF_REQD='" & Replace(strWFNotifReq, "'", "''") & "' where t1.TXT_WORKFLOW_ID='" & Replace(strWFId, "'", "''") & "'"
            objDataObject.ExecuteSQL(strSQL)
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            objDataObject.CommitTransaction()
            Return 1
        Catch ex As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Resolves the workflow id from the transaction row and then reads that workflow's caption.
    ''' The scalar subquery must yield at most one transaction row for the key. Any exception is
    ''' turned into Nothing.
    ''' </summary>
    Public Function cfGetWorkflowCaptionFromWFGuid(ByVal strWorkFlowGUID As String) As System.Data.DataTable
        Dim objdataset As DataTable = Nothing
        Try
            Dim strSQL As String
            strSQL = "SELECT T1.TXT_WORKFLOW_CAPTION FROM CONFSYS.WORKFLOW_MASTER T1 WHERE T1.TXT_WORKFLOW_ID=(SELECT T2.TXT_WORKFLOW_ID FROM WORKFLOW_TRANSACTION T2 WHERE T2." & IIf(strWorkFlowGUID.Length = 36, "TXT_WORKFLOW_GUID", "TXT_WF_TRANS_ID") & "='" & Replace(strWorkFlowGUID, "'", "''") & "')"
            objdataset = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(objdataset) Then
                Return objdataset
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function cfGetLOBIndxFromLOBName(ByVal strLOBName As String) As System.Data.DataTable
        Dim objDataset As DataTable = Nothing
        Try
            Dim strSQL As String
            ' Matches the directory caption case-insensitively and returns its DIRINDX; captions
            ' that differ only in case would all be returned.
            strSQL = "SELECT T1.DIRINDX FROM CONFSYS.CNFGTR_DIR_MSTR T1 WHERE UPPER(T1.DIRCAPTION)=UPPER('" & Replace(strLOBName, "'", "''") & "')"
            objDataset = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(objDataset) Then
                Return objDataset
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Each call advances the sequence through NEXTVAL, so a number is used up even if the caller
    ''' discards it. The table holds one row with a single column, SeqNum.
    ''' </summary>
    Public Function cfGetWFAttachmentDocSeqNumber() As DataTable
        Dim objDataset As DataTable = Nothing
        Try
            Dim strSQL As String
            strSQL = "select INS.SEQ_WORKFLOW_ATTACHMENTDOC.NEXTVAL as SeqNum from dual"
            objDataset = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(objDataset) Then
                Return objDataset
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the assembly version pair only for a transaction that is not yet complete
    ''' (TXT_WORKFLOW_COMPLETE=0), so a completed transaction gives an empty table. The key is
    ''' always matched against TXT_WF_TRANS_ID, and exceptions are rethrown instead of becoming
    ''' Nothing.
    ''' </summary>
    Public Function cfGetAssemblyInfoStatus(ByVal strWFTransID As String) As DataTable
        Dim objDataset As DataTable = Nothing
        Try
            Dim strSQL As String
            strSQL = "Select t1.TXT_ASSEMBLY_VERSION,t1.TXT_ASSEMBLY_MANIFEST_VERSION From INS.WORKFLOW_TRANSACTION t1 where t1.TXT_WF_TRANS_ID='" & Replace(strWFTransID, "'", "''") & "' and t1.TXT_WORKFLOW_COMPLETE=0"
            objDataset = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(objDataset) Then
                Return objDataset
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' inserts erro in workflow transation
    ''' </summary>
    Sub csInsert_Error_Transaction(ByVal strLVWORKFLOW_GUID As String, ByVal strLVErrorMessage As String, Optional ByVal TransId As Decimal = 0)
        ' Counts the matching rows first, then either updates the error message or inserts a row
        ' that holds only the key, the message and the insert audit values. Timestamps come from
        ' the database clock (sysdate), whereas csInsert_Error_Log sends the client's Date.Now.
        ' TransId is written as 0 when the caller omits it.
        Try
            Dim Sql As String
            Dim objDr As DataRow
            Dim strSQL As String

            If strLVWORKFLOW_GUID.Length = 36 Then
                Sql = "SELECT COUNT(1) FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WORKFLOW_GUID='" + Replace(strLVWORKFLOW_GUID, "'", "''") + "'"
            Else
                Sql = "SELECT COUNT(1) FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WF_TRANS_ID='" + Replace(strLVWORKFLOW_GUID, "'", "''") + "'"
            End If
            objDr = objDataObject.getSQLDataRow(Sql)
            ' The count looks only in the column chosen by the key's length, but the update below
            ' matches the value in either key column.
            If objDr(0) > 0 Then
                ' Formatting sysdate with to_char and parsing it back with to_date keeps the
                ' database time to the whole second.
                strSQL = " UPDATE INS.WORKFLOW_TRANSACTION SET TXT_ERROR_MESSAGE='" & Replace(strLVErrorMessage, "'", "''") & "',DAT_MODIFY_DATE=to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am'),NUM_MODIFY_TRANS_ID=" & CStr(TransId) & " WHERE TXT_WORKFLOW_GUID = '" & Replace(strLVWORKFLOW_GUID, "'", "''") & "' or TXT_WF_TRANS_ID ='" & Replace(strLVWORKFLOW_GUID, "'", "''") & "'"
                objDataObject.ExecuteSQL(strSQL)
            Else
                ' The key is written to the same column that was used in the count above. These
                ' statements run without BeginTransaction.
                strSQL = " INSERT INTO INS.WORKFLOW_TRANSACTION(" & IIf(strLVWORKFLOW_GUID.Length = 36, "TXT_WORKFLOW_GUID", "TXT_WF_TRANS_ID") & ",TXT_ERROR_MESSAGE,DAT_INSERT_DATE,NUM_INSERT_TRANS_ID) " & _
                             " VALUES('" & Replace(strLVWORKFLOW_GUID, "'", "''") & "','" & Replace(strLVErrorMessage, "'", "''") & "',to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am')," & CStr(TransId) & ")"
                objDataObject.ExecuteSQL(strSQL)
            End If
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' inserts erro in workflow log tablefor workflow GUI
    ''' </summary>
    Sub csInsert_Error_Log(ByVal strLVWORKFLOW_GUID As String, _
                                ByVal strLVWorkFlowStateID As String, _
                                ByVal strLVErrorMessage As String, _
                            Optional ByVal TransId As Decimal = 0, _
                            Optional ByVal strLVProcessName As String = "", _
                            Optional ByVal strLVLOBName As String = "", _
                             Optional ByVal strLVGrpName As String = "")
        ' Each statement turns the state name into its id with a subquery. An unknown name yields
        ' a null id, which matches no row in the count, so each such call inserts another row with
        ' a null state. The update changes only the message and the modify audit fields; LOB,
        ' process and group are written only when a row is inserted.
        Try
            Dim Sql As String
            Dim objDr As DataRow
            Dim strSQL As String
            Sql = "SELECT COUNT(1) FROM INS.WORKFLOW_TRANS_LOG WHERE TXT_WF_TRANS_ID='" & Replace(strLVWORKFLOW_GUID, "'", "''") & "' and TXT_STATE_ID=(SELECT txt_state_id FROM confsys.workflow_state_master t2 WHERE t2.txt_state_name ='" & Replace(strLVWorkFlowStateID, "'", "''") & "')"
            objDr = objDataObject.getSQLDataRow(Sql)
            If objDr(0) > 0 Then
                ' Formatting with the invariant culture makes the digits and the AM/PM marker fit
                ' the DD/MM/YYYY HH:MI:SS AM mask on machines with any culture setting.
                strSQL = " UPDATE INS.WORKFLOW_TRANS_LOG SET TXT_ERROR_MESSAGE='" & Replace(strLVErrorMessage, "'", "''") & "',DAT_MODIFY_DATE=TO_DATE('" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','DD/MM/YYYY HH:MI:SS AM'),NUM_MODIFY_TRANS_ID=" & CStr(TransId) & " WHERE TXT_WF_TRANS_ID = '" & Replace(strLVWORKFLOW_GUID, "'", "''") & "' and TXT_STATE_ID=(SELECT txt_state_id FROM confsys.workflow_state_master t2 WHERE t2.txt_state_name ='" & Replace(strLVWorkFlowStateID, "'", "''") & "')"
                objDataObject.ExecuteSQL(strSQL)
            Else
                strSQL = " INSERT INTO INS.WORKFLOW_TRANS_LOG(TXT_WF_TRANS_ID,TXT_STATE_ID,TXT_ERROR_MESSAGE,DAT_INSERT_DATE,DAT_MODIFY_DATE,NUM_INSERT_TRANS_ID,TXT_LOB_ID,TXT_PROCESSFLOW_ID,USER_GROUP_NAME ) " & _
                         " VALUES('" & Replace(strLVWORKFLOW_GUID, "'", "''") & "',(SELECT txt_state_id FROM confsys.workflow_state_master t2 WHERE t2.txt_state_name ='" & Replace(strLVWorkFlowStateID, "'", "''") & "'),'" & Replace(strLVErrorMessage, "'", "''") & "',TO_DATE('" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','DD/MM/YYYY HH:MI:SS AM'),TO_DATE('" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','DD/MM/YYYY HH:MI:SS AM')," & CStr(TransId) & ",'" & Replace(strLVLOBName, "'", "''") & "','" & Replace(strLVProcessName, "'", "''") & "','" & Replace(strLVGrpName, "'", "''") & "')"
                objDataObject.ExecuteSQL(strSQL)
            End If
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Sub

End Class
