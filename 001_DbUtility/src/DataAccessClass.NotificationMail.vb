' Records workflow notifications in INS.WORKFLOW_NOTIFICATION_TRANS and reads the workflow
' configuration they rely on, all through the shared objDataObject connection. The two writers,
' cfInsertNotificationTrans and cfInsertMailSend, first drop the sender from the recipient list
' with cfRemoveSenderGroup and turn the rest into a quoted SQL IN list. They then open a
' transaction and insert one row per recipient that exists in CONFSYS.CNFGTR_GRP_MSTR. On success
' they commit and return a nonzero code; on failure they roll back and return 0, passing a message
' back through the ByRef strLVErrMsg. The lookup functions each run one SELECT with quotes doubled
' and return the DataTable, or Nothing on failure.
Imports System
Imports System.Data.OracleClient
Imports System.Web

Partial Public Class DataAccessClass

#Region "Insert Transaction Table"

    ''' <summary>
    ''' Returns 1 after committing and 0 after rolling back, with strLVErrMsg holding either the
    ''' success text or the failure text. A recipient gets a row only if its name matches a GRPNAME
    ''' in CONFSYS.CNFGTR_GRP_MSTR, so unknown names are skipped without an error. An empty IN list
    ''' inserts nothing but still commits and returns 1. strLVOfficeCode is the only value placed
    ''' into the SQL unquoted, as a number.
    ''' </summary>
    Public Function cfInsertNotificationTrans(ByVal strWFGUID As String, ByVal strSTATEID As String, ByVal strNOTIFIFROM As String, ByVal strNOTIFITO As String, ByVal strLOBID As String, ByVal strPROCESSID As String, ByVal strNOTIFISTATUS As String, ByVal strNOTIFICOMMENT As String, ByVal strLVWorkflowCaption As String, ByRef strLVErrMsg As String, ByVal strLVOfficeCode As Decimal, ByVal strLVOfficeName As String) As Integer
        Dim strSql As String
        Dim strSql1 As String
        Dim StrSql2 As String
        Dim StrSql3 As String
        Dim dttemp As DataTable
        Dim DTSelect As DataTable
        Dim drSelect As DataRow
        Dim blnBackNotifReqd As Boolean = False
        Dim dttemp1 As DataRow
        Dim str As String
        Dim STRNOTIFIGRPIDS As String
        Dim NotifyGrpids() As String
        Dim strnotifigrpid As String
        Dim DTSelectGrp As DataTable
        Dim drSelectgrp As DataRow
        Dim strnotifigrpid1 As String
        Dim NotifyGrpids1() As String
        Dim strnotifigrpid2 As String
        Try

            ' Builds the recipient IN list without the sender, with quotes doubled. Example: sender
            ' "A" and recipients "A,B,C" give "'B','C'". If every entry is the sender, the list
            ' becomes ''.
            strNOTIFITO = cfRemoveSenderGroup(strNOTIFITO, strNOTIFIFROM)
            strNOTIFITO = "'" & strNOTIFITO.Replace("'", "''").Replace(",", "','") & "'"

            ' Every statement from here to the end shares this transaction, so each exit path
            ' below must end in a commit or a rollback.
            objDataObject.BeginTransaction()


            ' A 36-character value is matched against TXT_WORKFLOW_GUID, any other length against
            ' TXT_WF_TRANS_ID. The config lookups in the closing step below use the same rule.
            strSql = "SELECT TXT_BACK_NOTIF_REQD FROM CONFSYS.WORKFLOW_NOTIFICATION_CONFIG a WHERE TXT_WORKFLOW_ID=(SELECT TXT_WORKFLOW_ID FROM INS.WORKFLOW_TRANSACTION WHERE " & IIf(strWFGUID.Length = 36, "TXT_WORKFLOW_GUID", "TXT_WF_TRANS_ID") & "='" & Replace(strWFGUID, "'", "''") & "') "

            dttemp = objDataObject.getSQLDataTable(strSql)
            If Not IsNothing(dttemp) AndAlso dttemp.Rows.Count > 0 Then
                ' An empty result leaves the closing step off. Only the text "1" turns on
                ' closing of pending return notifications.
                If dttemp.Rows(0).Item(0) = "1" Then
                    blnBackNotifReqd = True
                End If

            End If

            ' Counts existing rows for this workflow, state and sender that go to any of the
            ' recipients. The result only decides the order of steps. Both branches end by
            ' inserting the rows and committing.
            strSql1 = "select count(1) CNT from INS.WORKFLOW_NOTIFICATION_TRANS where TXT_WORKFLOW_GUID = '" & Replace(strWFGUID, "'", "''") & "' and TXT_STATE_ID ='" & Replace(strSTATEID, "'", "''") & "' AND TXT_NOTIF_FROM_GRP='" & Replace(strNOTIFIFROM, "'", "''") & "' AND TXT_NOTIF_TO_GRP IN (" & strNOTIFITO & ")"
            drSelect = objDataObject.getSQLDataRow(strSql1)
            If Not IsNothing(drSelect) Then
                ' First-time path: insert the rows, check for an error, then run the optional
                ' closing step before committing.
                If drSelect("CNT") = 0 Then
                    ' INSERT ... SELECT produces one row per matching group. The notification date
                    ' and the insert date both take SYSDATE, sent through TO_CHAR and back with
                    ' the same 12-hour mask, so they keep the current time to the second.
                    strSql1 = "INSERT INTO workflow_notification_trans(txt_workflow_guid, txt_state_id, txt_notif_from_grp," & _
        "txt_notif_to_grp, txtlob_id, txt_process_id," & _
        "txt_notifi_status, txt_notifi_comment,txt_workflow_caption,dt_notification_date,dat_insert_date,NUM_OFFICE_CD,TXT_OFFICE) SELECT '" & Replace(strWFGUID, "'", "''") & "','" & Replace(strSTATEID, "'", "''") & "','" & Replace(strNOTIFIFROM, "'", "''") & "',GRPNAME,'" & Replace(strLOBID, "'", "''") & "', '" & Replace(strPROCESSID, "'", "''") & "','" & Replace(strNOTIFISTATUS, "'", "''") & "', '" & _
                               Replace(strNOTIFICOMMENT, "'", "''") & "','" & Replace(strLVWorkflowCaption, "'", "''") & "',TO_DATE (TO_CHAR (SYSDATE, 'dd/mm/yyyy hh:mi:ss am'),'dd/mm/yyyy hh:mi:ss am'),TO_DATE" & " (TO_CHAR (SYSDATE, 'dd/mm/yyyy hh:mi:ss am'),'dd/mm/yyyy hh:mi:ss am')," & strLVOfficeCode & ",'" & Replace(strLVOfficeName, "'", "''") & "' FROM CONFSYS.CNFGTR_GRP_MSTR WHERE GRPNAME IN (" & strNOTIFITO & ")"

                    objDataObject.ExecuteSQL(strSql1)
                    ' The code checks ErrorMessage after ExecuteSQL instead of relying on an
                    ' exception to catch a failed insert.
                    If objDataObject.ErrorMessage <> "" Then
                        objDataObject.RollBackTransaction()
                        strLVErrMsg = objDataObject.ErrorMessage
                        Return 0
                    Else

                        ' Closing step: looks for notifications still PENDING that any current
                        ' recipient sent back to the current sender.
                        If blnBackNotifReqd = True Then

                            StrSql2 = "SELECT COUNT(1) FROM INS.WORKFLOW_NOTIFICATION_TRANS WHERE TXT_WORKFLOW_GUID='" & Replace(strWFGUID, "'", "''") & "' AND TXT_NOTIF_FROM_GRP IN(" & strNOTIFITO & ") AND TXT_NOTIF_TO_GRP='" & Replace(strNOTIFIFROM, "'", "''") & "' AND TXT_NOTIFI_STATUS='PENDING'"
                            dttemp = objDataObject.getSQLDataTable(StrSql2)

                            If Not IsNothing(dttemp) Then
                                ' COUNT(1) always returns exactly one row, so Rows(0) exists
                                ' whenever the query succeeds.
                                If (dttemp.Rows(0).Item(0) > 0) Then
                                    ' Collects the TXT_NOTIFI_GRP_ID lists from the config rows of
                                    ' the states that hold those pending notifications. Only rows
                                    ' with TXT_STATE_OWNER = 1 and a non-null group list are used.
                                    StrSql2 = "SELECT TXT_NOTIFI_GRP_ID FROM CONFSYS.WORKFLOW_NOTIFICATION_CONFIG " & _
                                              "WHERE TXT_WORKFLOW_ID = (SELECT TXT_WORKFLOW_ID FROM INS.WORKFLOW_TRANSACTION " & _
                                              "WHERE " & IIf(strWFGUID.Length = 36, "TXT_WORKFLOW_GUID", "TXT_WF_TRANS_ID") & "='" & Replace(strWFGUID, "'", "''") & "') " & _
                                              "AND TXT_STATE_ID IN (SELECT distinct TXT_STATE_ID FROM INS.WORKFLOW_NOTIFICATION_TRANS " & _
                                              "WHERE TXT_WORKFLOW_GUID = '" & Replace(strWFGUID, "'", "''") & "' AND TXT_NOTIF_FROM_GRP IN (" & strNOTIFITO & ") " & _
                                              "AND TXT_NOTIF_TO_GRP = '" & Replace(strNOTIFIFROM, "'", "''") & "' AND TXT_NOTIFI_STATUS = 'PENDING') " & _
                                              "AND TXT_STATE_OWNER = 1 " & _
                                              "AND NOT TXT_NOTIFI_GRP_ID IS NULL"
                                    DTSelectGrp = objDataObject.getSQLDataTable(StrSql2)

                                    If Not IsNothing(DTSelectGrp) Then
                                        If DTSelectGrp.Rows.Count > 0 Then
                                            ' Merges every row's comma-separated group list into
                                            ' one list with no duplicates, kept with a leading
                                            ' comma. Example: rows "G1,G2" and "G2,G3" give
                                            ' ",G1,G2,G3".
                                            strnotifigrpid2 = ""
                                            For Each drSelectgrp In DTSelectGrp.Rows
                                                STRNOTIFIGRPIDS = drSelectgrp("TXT_NOTIFI_GRP_ID").ToString
                                                NotifyGrpids = STRNOTIFIGRPIDS.Split(",")
                                                For Each strnotifigrpid In NotifyGrpids
                                                    If strnotifigrpid <> "" Then
                                                        ' Both sides are wrapped in commas so that only
                                                        ' whole entries match. With ",G12" collected,
                                                        ' checking "G1" searches ",,G12," for ",G1," and
                                                        ' finds nothing, so G1 is added.
                                                        If Not ("," & strnotifigrpid2 & ",").Contains("," & strnotifigrpid & ",") Then
                                                            strnotifigrpid2 = strnotifigrpid2 & "," & strnotifigrpid
                                                        End If
                                                    End If
                                                Next

                                            Next

                                            If strnotifigrpid2 <> "" Then
                                                ' Trim removes the leading comma before quoting.
                                                ' Example: ",G1,G2" becomes "'G1','G2'".
                                                strnotifigrpid1 = "'" & strnotifigrpid2.Trim(",").Replace("'", "''").Replace(",", "','") & "'"

                                                ' Marks DONE only pending rows sent from a current
                                                ' recipient to one of the collected groups. This can
                                                ' cover more groups than the current sender.
                                                StrSql3 = "UPDATE INS.WORKFLOW_NOTIFICATION_TRANS SET TXT_NOTIFI_STATUS = 'DONE', DAT_MODIFY_DATE=to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am') " & _
                                                          "WHERE TXT_WORKFLOW_GUID='" & Replace(strWFGUID, "'", "''") & "' AND TXT_NOTIF_FROM_GRP IN (" & strNOTIFITO & ") AND TXT_NOTIF_TO_GRP IN (" & strnotifigrpid1 & ") " & _
                                                          "AND TXT_NOTIFI_STATUS = 'PENDING'"

                                                objDataObject.ExecuteSQL(StrSql3)

                                            End If

                                        End If
                                    End If

                                End If
                            End If

                        End If


                        ' The failure check happens once, after the optional update, so a failed
                        ' update also rolls back the insert made above.
                        If objDataObject.ErrorMessage <> "" Then
                            objDataObject.RollBackTransaction()
                            strLVErrMsg = objDataObject.ErrorMessage
                            Return 0
                        End If

                        strLVErrMsg = "Notification successfully sent"
                        objDataObject.CommitTransaction()
                        Return 1
                    End If
                Else

                    '------Code added for the close notification point 10/09/14-------

                    If blnBackNotifReqd = True Then

                        ' Rows already exist for this sender and recipients. The same closing step
                        ' as in the first-time path runs here, but before the insert.
                        StrSql2 = "SELECT COUNT(1) FROM INS.WORKFLOW_NOTIFICATION_TRANS WHERE TXT_WORKFLOW_GUID='" & Replace(strWFGUID, "'", "''") & "' AND TXT_NOTIF_FROM_GRP IN(" & strNOTIFITO & ") AND TXT_NOTIF_TO_GRP='" & Replace(strNOTIFIFROM, "'", "''") & "' AND TXT_NOTIFI_STATUS='PENDING'"
                        dttemp = objDataObject.getSQLDataTable(StrSql2)

                        If Not IsNothing(dttemp) Then
                            If (dttemp.Rows(0).Item(0) > 0) Then
                                StrSql2 = "SELECT TXT_NOTIFI_GRP_ID FROM CONFSYS.WORKFLOW_NOTIFICATION_CONFIG " & _
                                          "WHERE TXT_WORKFLOW_ID = (SELECT TXT_WORKFLOW_ID FROM INS.WORKFLOW_TRANSACTION " & _
                                          "WHERE " & IIf(strWFGUID.Length = 36, "TXT_WORKFLOW_GUID", "TXT_WF_TRANS_ID") & "='" & Replace(strWFGUID, "'", "''") & "') " & _
                                          "AND TXT_STATE_ID IN (SELECT distinct TXT_STATE_ID FROM INS.WORKFLOW_NOTIFICATION_TRANS " & _
                                          "WHERE TXT_WORKFLOW_GUID = '" & Replace(strWFGUID, "'", "''") & "' AND TXT_NOTIF_FROM_GRP IN (" & strNOTIFITO & ") " & _
                                          "AND TXT_NOTIF_TO_GRP = '" & Replace(strNOTIFIFROM, "'", "''") & "' AND TXT_NOTIFI_STATUS = 'PENDING') " & _
                                          "AND TXT_STATE_OWNER = 1 " & _
                                          "AND NOT TXT_NOTIFI_GRP_ID IS NULL"
                                DTSelectGrp = objDataObject.getSQLDataTable(StrSql2)

                                If Not IsNothing(DTSelectGrp) Then
                                    If DTSelectGrp.Rows.Count > 0 Then
                                        strnotifigrpid2 = ""
                                        For Each drSelectgrp In DTSelectGrp.Rows
                                            STRNOTIFIGRPIDS = drSelectgrp("TXT_NOTIFI_GRP_ID").ToString
                                            NotifyGrpids = STRNOTIFIGRPIDS.Split(",")
                                            For Each strnotifigrpid In NotifyGrpids
                                                If strnotifigrpid <> "" Then
                                                    If Not ("," & strnotifigrpid2 & ",").Contains("," & strnotifigrpid & ",") Then
                                                        strnotifigrpid2 = strnotifigrpid2 & "," & strnotifigrpid
                                                    End If
                                                End If
                                            Next

                                        Next

                                        If strnotifigrpid2 <> "" Then
                                            strnotifigrpid1 = "'" & strnotifigrpid2.Trim(",").Replace("'", "''").Replace(",", "','") & "'"


                                            StrSql3 = "UPDATE INS.WORKFLOW_NOTIFICATION_TRANS SET TXT_NOTIFI_STATUS = 'DONE', DAT_MODIFY_DATE=to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am') " & _
                                                      "WHERE TXT_WORKFLOW_GUID='" & Replace(strWFGUID, "'", "''") & "' AND TXT_NOTIF_FROM_GRP IN (" & strNOTIFITO & ") AND TXT_NOTIF_TO_GRP IN (" & strnotifigrpid1 & ") " & _
                                                      "AND TXT_NOTIFI_STATUS = 'PENDING'"

                                            objDataObject.ExecuteSQL(StrSql3)

                                        End If

                                    End If
                                End If
                            End If
                        End If

                    End If

                End If

                ' This insert runs in the existing-rows branch as well, so the same workflow,
                ' state, sender and recipient can end up with more than one row.
                strSql1 = "INSERT INTO workflow_notification_trans(txt_workflow_guid, txt_state_id, txt_notif_from_grp," & _
        "txt_notif_to_grp, txtlob_id, txt_process_id," & _
        "txt_notifi_status, txt_notifi_comment,txt_workflow_caption,dt_notification_date,dat_insert_date,NUM_OFFICE_CD,TXT_OFFICE) SELECT '" & Replace(strWFGUID, "'", "''") & "','" & Replace(strSTATEID, "'", "''") & "','" & Replace(strNOTIFIFROM, "'", "''") & "',GRPNAME, '" & Replace(strLOBID, "'", "''") & "', '" & Replace(strPROCESSID, "'", "''") & "','" & Replace(strNOTIFISTATUS, "'", "''") & "', '" & _
                              Replace(strNOTIFICOMMENT, "'", "''") & "','" & Replace(strLVWorkflowCaption, "'", "''") & "',TO_DATE (TO_CHAR (SYSDATE, 'dd/mm/yyyy hh:mi:ss am'),'dd/mm/yyyy hh:mi:ss am'),TO_DATE" & " (TO_CHAR (SYSDATE, 'dd/mm/yyyy hh:mi:ss am'),'dd/mm/yyyy hh:mi:ss am')," & strLVOfficeCode & ",'" & Replace(strLVOfficeName, "'", "''") & "' FROM CONFSYS.CNFGTR_GRP_MSTR WHERE GRPNAME IN (" & strNOTIFITO & ")"

                objDataObject.ExecuteSQL(strSql1)

                ' A single check after the optional update and the insert. An error message
                ' present at this point rolls back both.
                If objDataObject.ErrorMessage <> "" Then
                    objDataObject.RollBackTransaction()
                    strLVErrMsg = objDataObject.ErrorMessage
                    Return 0
                End If

                strLVErrMsg = "Notification successfully sent"
                objDataObject.CommitTransaction()
                Return 1
            Else
                ' A null count row means the count query failed, so nothing is written.
                objDataObject.RollBackTransaction()
                strLVErrMsg = "Error in notification selection"
                Return 0
            End If
        Catch ex As Exception
            ' Any exception, including a failed type conversion when reading the config flag or
            ' CNT, rolls back the whole transaction and returns the exception text.
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            Return 0

        Finally
        End Try
    End Function

    ''' <summary>
    ''' Unlike the 36-character rule used in cfInsertNotificationTrans, this lookup only ever
    ''' matches TXT_WF_TRANS_ID. A GUID-form value therefore returns an empty table, not Nothing.
    ''' </summary>
    Public Function cfGetNotificationWorkFlowID(ByVal strWorkFlowGUID As String) As DataTable

        Dim strSql As String
        Dim dtSQl As DataTable
        dtSQl = Nothing
        Try
            strSql = "select TXT_WORKFLOW_ID from WORKFLOW_TRANSACTION where TXT_WF_TRANS_ID='" & Replace(strWorkFlowGUID, "'", "''") & "'"
            dtSQl = objDataObject.getSQLDataTable(strSql)
            If Not IsNothing(dtSQl) Then
                cfGetNotificationWorkFlowID = dtSQl
            Else
                cfGetNotificationWorkFlowID = Nothing
            End If
        Catch ex As Exception
            cfGetNotificationWorkFlowID = Nothing
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Despite the parameter name, the value is compared with TXT_WORKFLOW_ID, such as the value
    ''' cfGetNotificationWorkFlowID returns. Only rows with TXT_STATE_OWNER = 1 come back, and on
    ''' any failure the result is Nothing.
    ''' </summary>
    Public Function cfGetNotificationWorkFlowDetails(ByVal strWorkFlowGUID As String, ByVal strStateID As String) As DataTable
        Dim strSql As String
        Dim dtSQl As DataTable
        dtSQl = Nothing
        Try
            strSql = "select * from CONFSYS.WORKFLOW_NOTIFICATION_CONFIG wnc where wnc.TXT_WORKFLOW_ID='" & Replace(strWorkFlowGUID, "'", "''") & "' and wnc.TXT_STATE_ID='" & Replace(strStateID, "'", "''") & "' AND wnc.TXT_STATE_OWNER=1"
            dtSQl = objDataObject.getSQLDataTable(strSql)
            If Not IsNothing(dtSQl) Then
                cfGetNotificationWorkFlowDetails = dtSQl
            Else
                cfGetNotificationWorkFlowDetails = Nothing
            End If
        Catch ex As Exception
            cfGetNotificationWorkFlowDetails = Nothing
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Finds the process ID mapped to a group, workflow and LOB. All three must match exactly, and
    ''' a missing mapping gives an empty table.
    ''' </summary>
    Public Function cfGetNotificationWorkFlowProcessID(ByVal strWorkFlowID As String, ByVal strLOBID As String, ByVal strWorkFlowGrpID As String) As DataTable
        Dim strSql As String
        Dim dtSQl As DataTable
        dtSQl = Nothing
        Try
            strSql = "select TXT_PROCESS_ID from WORKFLOW_LOB_GRP_WORKFLOW_MAP t1 where t1.TXT_GRP_ID='" & Replace(strWorkFlowGrpID, "'", "''") & "' and t1.TXT_WORKFLOW_ID='" & Replace(strWorkFlowID, "'", "''") & "' and t1.TXTLOB_ID='" & Replace(strLOBID, "'", "''") & "'"
            dtSQl = objDataObject.getSQLDataTable(strSql)
            If Not IsNothing(dtSQl) Then
                cfGetNotificationWorkFlowProcessID = dtSQl
            Else
                cfGetNotificationWorkFlowProcessID = Nothing
            End If
        Catch ex As Exception
            cfGetNotificationWorkFlowProcessID = Nothing
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Maps a state name to its TXT_STATE_ID by exact, case-sensitive text comparison in the SQL.
    ''' An exception gives Nothing.
    ''' </summary>
    Public Function cfGetNotificationWorkFlowStateID(ByVal strStateName As String) As DataTable
        Dim strSql As String
        Dim dtSQl As DataTable
        dtSQl = Nothing
        Try
            strSql = "select t1.TXT_STATE_ID from WORKFLOW_STATE_MASTER t1 where t1.TXT_STATE_NAME='" & Replace(strStateName, "'", "''") & "'"

            dtSQl = objDataObject.getSQLDataTable(strSql)
            If Not IsNothing(dtSQl) Then
                cfGetNotificationWorkFlowStateID = dtSQl
            Else
                cfGetNotificationWorkFlowStateID = Nothing
            End If
        Catch ex As Exception
            cfGetNotificationWorkFlowStateID = Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns 1 when this is the first mail for the workflow and state, or when the earlier rows
    ''' had NUM_EMAIL_SEND = 0 and have just been set to 1. Returns 2 when the earlier rows were
    ''' already marked as sent. Returns 0 after a failure, with strLVErrMsg set.
    ''' </summary>
    Public Function cfInsertMailSend(ByVal strWFGUID As String, ByVal strSTATEID As String, ByVal strNOTIFIFROM As String, ByVal strNOTIFITO As String, ByVal strLOBID As String, ByVal strPROCESSID As String, ByVal strNOTIFISTATUS As String, ByVal strLVWorkflowCaption As String, ByRef strLVErrMsg As String) As Integer
        Dim strSql As String
        Dim strSql1 As String
        Dim drSelect As DataRow
        Dim drSelect1 As DataRow

        Try

            ' Example: sender "A" and recipients "A,B,A" give "'B'".
            strNOTIFITO = cfRemoveSenderGroup(strNOTIFITO, strNOTIFIFROM)
            strNOTIFITO = "'" & strNOTIFITO.Replace("'", "''").Replace(",", "','") & "'"

            objDataObject.BeginTransaction()
            ' Unlike cfInsertNotificationTrans, this count ignores sender and recipients, so any
            ' earlier row for the workflow and state chooses the update path.
            strSql1 = "select count(1) CNT from WORKFLOW_NOTIFICATION_TRANS where TXT_WORKFLOW_GUID = '" & Replace(strWFGUID, "'", "''") & "' and TXT_STATE_ID ='" & Replace(strSTATEID, "'", "''") & "'"
            drSelect = objDataObject.getSQLDataRow(strSql1)
            ' If no row comes back, the transaction is rolled back and 0 is returned with an
            ' error message.
            If Not IsNothing(drSelect) Then
                ' No rows yet: insert the recipients with NUM_EMAIL_SEND already set to 1.
                If drSelect("CNT") = 0 Then
                    ' Same sender-free IN list and SYSDATE round trip as the notification insert.
                    ' There is no comment, office or office-code column here.
                    strSql = "insert into WORKFLOW_NOTIFICATION_TRANS " & _
                             "(TXT_WORKFLOW_GUID,TXT_STATE_ID,TXT_NOTIF_FROM_GRP,TXT_NOTIF_TO_GRP,TXTLOB_ID,TXT_PROCESS_ID,TXT_NOTIFI_STATUS,NUM_EMAIL_SEND," & _
                             "TXT_WORKFLOW_CAPTION,DT_NOTIFICATION_DATE,DAT_INSERT_DATE) " & _
                             "SELECT '" & Replace(strWFGUID, "'", "''") & "','" & Replace(strSTATEID, "'", "''") & "','" & Replace(strNOTIFIFROM, "'", "''") & "',GRPNAME,'" & Replace(strLOBID, "'", "''") & "','" & Replace(strPROCESSID, "'", "''") & "','" & Replace(strNOTIFISTATUS, "'", "''") & "',1,'" & Replace(strLVWorkflowCaption, "'", "''") & "'," & _
                             "to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am')," & _
                             "to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am') " & _
                             "FROM CONFSYS.CNFGTR_GRP_MSTR WHERE GRPNAME IN (" & strNOTIFITO & ")"

                    objDataObject.ExecuteSQL(strSql)
                    If objDataObject.ErrorMessage <> "" Then
                        objDataObject.RollBackTransaction()
                        strLVErrMsg = objDataObject.ErrorMessage
                        Return 0
                    Else
                        strLVErrMsg = "Notification Mail successfully sent"
                        objDataObject.CommitTransaction()
                        Return 1
                    End If
                Else
                    ' Reads NUM_EMAIL_SEND from the row getSQLDataRow returns. That single value
                    ' stands in for every existing row of this workflow and state.
                    strSql = "select NUM_EMAIL_SEND  from WORKFLOW_NOTIFICATION_TRANS where TXT_WORKFLOW_GUID = '" & Replace(strWFGUID, "'", "''") & "' and TXT_STATE_ID ='" & Replace(strSTATEID, "'", "''") & "'"
                    drSelect1 = objDataObject.getSQLDataRow(strSql)
                    If Not IsNothing(drSelect1) Then
                        ' Example: earlier rows with 0 are all set to 1, new rows are added, and
                        ' the call returns 1. If the value read is anything other than 0, only new
                        ' rows are added and the call returns 2.
                        If drSelect1("NUM_EMAIL_SEND") = 0 Then
                            ' Updates every row for this workflow and state, whatever its sender
                            ' or recipient, before the new rows are inserted in the same
                            ' transaction.
                            strSql1 = "update WORKFLOW_NOTIFICATION_TRANS set NUM_EMAIL_SEND = 1, DAT_MODIFY_DATE=to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am') WHERE " & _
                                    "txt_state_id ='" & Replace(strSTATEID, "'", "''") & "' AND TXT_WORKFLOW_GUID ='" & Replace(strWFGUID, "'", "''") & "'"
                            objDataObject.ExecuteSQL(strSql1)

                            ' The insert's error check also covers the update above, because both
                            ' run in this transaction before the commit.
                            strSql = "insert into WORKFLOW_NOTIFICATION_TRANS " & _
                             "(TXT_WORKFLOW_GUID,TXT_STATE_ID,TXT_NOTIF_FROM_GRP,TXT_NOTIF_TO_GRP,TXTLOB_ID,TXT_PROCESS_ID,TXT_NOTIFI_STATUS,NUM_EMAIL_SEND," & _
                             "TXT_WORKFLOW_CAPTION,DT_NOTIFICATION_DATE,DAT_INSERT_DATE) " & _
                             "SELECT '" & Replace(strWFGUID, "'", "''") & "','" & Replace(strSTATEID, "'", "''") & "','" & Replace(strNOTIFIFROM, "'", "''") & "',GRPNAME,'" & Replace(strLOBID, "'", "''") & "','" & Replace(strPROCESSID, "'", "''") & "','" & Replace(strNOTIFISTATUS, "'", "''") & "',1,'" & Replace(strLVWorkflowCaption, "'", "''") & "'," & _
                             "to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am')," & _
                             "to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am') " & _
                             "FROM CONFSYS.CNFGTR_GRP_MSTR WHERE GRPNAME IN (" & strNOTIFITO & ")"

                            objDataObject.ExecuteSQL(strSql)
                            If objDataObject.ErrorMessage <> "" Then
                                objDataObject.RollBackTransaction()
                                strLVErrMsg = objDataObject.ErrorMessage
                                Return 0
                            Else
                                strLVErrMsg = "Notification Mail successfully sent"
                                objDataObject.CommitTransaction()
                                Return 1
                            End If

                        Else

                            ' The already-sent branch still adds a fresh set of recipient rows
                            ' flagged 1.
                            strSql = "insert into WORKFLOW_NOTIFICATION_TRANS " & _
                             "(TXT_WORKFLOW_GUID,TXT_STATE_ID,TXT_NOTIF_FROM_GRP,TXT_NOTIF_TO_GRP,TXTLOB_ID,TXT_PROCESS_ID,TXT_NOTIFI_STATUS,NUM_EMAIL_SEND," & _
                             "TXT_WORKFLOW_CAPTION,DT_NOTIFICATION_DATE,DAT_INSERT_DATE) " & _
                             "SELECT '" & Replace(strWFGUID, "'", "''") & "','" & Replace(strSTATEID, "'", "''") & "','" & Replace(strNOTIFIFROM, "'", "''") & "',GRPNAME,'" & Replace(strLOBID, "'", "''") & "','" & Replace(strPROCESSID, "'", "''") & "','" & Replace(strNOTIFISTATUS, "'", "''") & "',1,'" & Replace(strLVWorkflowCaption, "'", "''") & "'," & _
                             "to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am')," & _
                             "to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am') " & _
                             "FROM CONFSYS.CNFGTR_GRP_MSTR WHERE GRPNAME IN (" & strNOTIFITO & ")"

                            objDataObject.ExecuteSQL(strSql)

                            If objDataObject.ErrorMessage <> "" Then
                                objDataObject.RollBackTransaction()
                                strLVErrMsg = objDataObject.ErrorMessage
                                Return 0
                            Else
                                strLVErrMsg = "Notification Mail successfully sent"
                                objDataObject.CommitTransaction()
                                ' 2 lets the caller tell apart a mail sent again from a first
                                ' send, which returns 1 on the paths above.
                                Return 2
                            End If

                        End If
                    Else
                        strLVErrMsg = "Error in notification selection"
                        Return 0
                    End If

                End If
            Else
                ' The count query returned nothing, so the transaction opened above is rolled back
                ' before returning 0.
                objDataObject.RollBackTransaction()
                strLVErrMsg = "Error in notification selection"
                Return 0
            End If


        Catch ex As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            Return 0

        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns NUM_EMAIL_SEND for every row of the workflow and state, one row per recipient. It
    ''' gives an empty table if none exist and Nothing if the query fails.
    ''' </summary>
    Public Function cfGetEmailNotification(ByVal strWFGUID As String, ByVal strSTATEID As String) As DataTable
        Dim strSql As String
        Dim dtSQl As DataTable
        dtSQl = Nothing
        Try
            strSql = "select NUM_EMAIL_SEND from WORKFLOW_NOTIFICATION_TRANS where TXT_WORKFLOW_GUID = '" & Replace(strWFGUID, "'", "''") & "' and TXT_STATE_ID ='" & Replace(strSTATEID, "'", "''") & "'"
            dtSQl = objDataObject.getSQLDataTable(strSql)
            If Not IsNothing(dtSQl) Then
                cfGetEmailNotification = dtSQl
            Else
                cfGetEmailNotification = Nothing
            End If
        Catch ex As Exception
            cfGetEmailNotification = Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Drops the sender and empty entries from a comma-separated group list. Only whole entries
    ''' equal to the sender (case-sensitive) go: sender "A" and "A,B,,AB" give "B,AB".
    ''' </summary>
    Private Function cfRemoveSenderGroup(ByVal strLVGroups As String, ByVal strLVSender As String) As String
        ' Splitting on a comma keeps surrounding spaces, so " A" is not treated as the sender "A".
        ' An empty input gives an empty string.
        Return String.Join(",", Array.FindAll(strLVGroups.Split(","c), Function(strGrp As String) strGrp <> "" AndAlso strGrp <> strLVSender))
    End Function
#End Region

End Class
