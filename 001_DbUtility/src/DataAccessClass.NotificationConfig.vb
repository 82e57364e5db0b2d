Partial Public Class DataAccessClass

    ''' <summary>
    ''' Maintains the per-state notification config rows for a workflow and answers yes/no questions
    ''' about which states have owner rows (TXT_STATE_OWNER = 1) and non-owner rows (0). The update
    ''' and the delete each run one statement inside a transaction on the shared objDataObject.
    ''' Before committing, they call cfModifierOfAnyStateExists and cfOwnerOfAnyStateExists, and
    ''' roll back with a message if the workflow would keep non-owner rows but no owner row. The
    ''' Exists checks count rows with COUNT(1) and turn any exception into False. The mail-address
    ''' lookups join users to groups and return Nothing on failure.
    ''' </summary>
    Public Function cfUpdateWorkflowNotification(ByVal strNOTIFIGRPID As String, ByVal strSTATEID As String, ByVal strWORKFLOWID As String, ByVal strNOTIFIMSG As String, ByVal strEMAILMSG As String, _
                                                 ByVal strSMSMSG As String, ByVal strWFNotifReq As String, ByVal strStateOwner As String, _
                                         ByVal numLVModifyTransID As Decimal, ByVal dtLVModifyDate As String _
, ByRef strLVErrMsg As String) As Integer
        Try
            objDataObject.BeginTransaction()
            ' The row is matched on TXT_STATE_OWNER equal to strStateOwner, the same value written
            ' to it, so this update never changes a row's owner flag. The modify date uses the
            ' 24-hour DD/MM/YYYY HH24:MI:SS mask, not the AM/PM mask used by the message and
            ' error-log methods.
            Dim strSQL As String = "update CONFSYS.WORKFLOW_NOTIFICATION_CONFIG set TXT_NOTIFI_GRP_ID = '" & Replace(strNOTIFIGRPID, "'", "''") & _
            "' ,TXT_NOTIFI_MSG = '" & Replace(strNOTIFIMSG, "'", "''") & _
            "' ,TXT_EMAIL_MSG = '" & Replace(strEMAILMSG, "'", "''") & _
            "',TXT_SMS_MSG = '" & Replace(strSMSMSG, "'", "''") & _
            "',TXT_BACK_NOTIF_REQD = '" & Replace(strWFNotifReq, "'", "''") & _
            "',TXT_STATE_OWNER = '" & Replace(strStateOwner, "'", "''") & _
            "', NUM_MODIFY_TRANS_ID=" & CStr(numLVModifyTransID) & _
            " , DAT_MODIFY_DATE=TO_DATE('" & Replace(dtLVModifyDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS') WHERE txt_state_id ='" & Replace(strSTATEID, "'", "''") & _
            "' AND txt_workflow_id ='" & Replace(strWORKFLOWID, "'", "''") & "' AND TXT_STATE_OWNER='" & Replace(strStateOwner, "'", "''") & "'"
            objDataObject.ExecuteSQL(strSQL)
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If

            ' This uses And, not AndAlso, so both queries always run. Example: two non-owner rows
            ' and no owner row give True And (False = False), which is True, so the change is
            ' rolled back. Each check returns False on an exception, so a failed owner query also
            ' leads to a rollback, while a failed modifier query lets the commit go ahead.
            If (cfModifierOfAnyStateExists(strWORKFLOWID) And cfOwnerOfAnyStateExists(strWORKFLOWID) = False) Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = "Since state with non-owner groups exist, one state must exist as owner-group."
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

    Public Function cfDeleteNotification(ByVal strNOTIFIGRPID As String, ByVal strSTATEID As String, ByVal strWORKFLOWID As String, ByVal strStateOwner As String, ByRef strLVErrMsg As String) As Integer
        Try
            objDataObject.BeginTransaction()
            ' The state name is escaped once here, so the SQL below inserts it without a further
            ' Replace.
            strSTATEID = strSTATEID.Replace("'", "''")
            ' The state is found by display name through IN, so every state id sharing that
            ' display name is covered. A name with no match deletes nothing, and the transaction
            ' still commits if the owner rule holds.
            Dim strSQL As String = "DELETE confsys.workflow_notification_config WHERE txt_state_id in(select txt_state_id from workflow_state_master where workflow_state_master.txt_state_display_name='" & strSTATEID & "') AND txt_workflow_id ='" & Replace(strWORKFLOWID, "'", "''") & "'" & _
            " AND TXT_NOTIFI_GRP_ID ='" & Replace(strNOTIFIGRPID, "'", "''") & "' AND TXT_STATE_OWNER ='" & Replace(strStateOwner, "'", "''") & "'"

            objDataObject.ExecuteSQL(strSQL)

            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If

            ' This is the same owner rule as the update. Deleting the last owner row while
            ' non-owner rows remain is undone.
            If (cfModifierOfAnyStateExists(strWORKFLOWID) And cfOwnerOfAnyStateExists(strWORKFLOWID) = False) Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = "Before deleting state with owner group delete states with non-owner groups first."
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

    Public Function cfOwnerOfWorkflowStateExists(ByVal strWorkflowId As String, ByVal strWorkflowState As String) As Boolean
        Try
            Dim rowValue As DataRow
            ' The subquery uses =, so a display name that maps to more than one state id raises an
            ' error, which the Catch turns into False. An unknown name makes the subquery null,
            ' nothing equals null, and the count is 0.
            Dim strSQL As String = "SELECT count(1) FROM confsys.workflow_notification_config WHERE TXT_STATE_OWNER = 1 AND txt_state_id = " & _
                                    "(select txt_state_id from confsys.workflow_state_master where workflow_state_master.txt_state_display_name='" & Replace(strWorkflowState, "'", "''") & "') AND txt_workflow_id = '" & Replace(strWorkflowId, "'", "''") & "'"
            rowValue = objDataObject.getSQLDataRow(strSQL)

            ' IsNothing is tested first, so a missing row yields False instead of an index error.
            Return (Not (IsNothing(rowValue)) AndAlso rowValue(0) > 0)
        Catch ex As Exception
            Return False
        Finally
        End Try
    End Function

    Public Function cfOwnerOfAnyOtherStateExists(ByVal strWorkflowId As String, ByVal strExceptionState As String) As Boolean
        Try
            Dim rowValue As DataRow
            ' With <>, an unknown exception state makes the subquery null and every comparison
            ' unknown. The count is then 0 and False is returned, rather than a count of all owner
            ' rows.
            Dim strSQL As String = "SELECT count(1) FROM confsys.workflow_notification_config WHERE TXT_STATE_OWNER = 1 AND txt_state_id <> " & _
                                    "(select txt_state_id from confsys.workflow_state_master where workflow_state_master.txt_state_display_name='" & Replace(strExceptionState, "'", "''") & "') AND txt_workflow_id = '" & Replace(strWorkflowId, "'", "''") & "'"
            rowValue = objDataObject.getSQLDataRow(strSQL)

            Return (Not (IsNothing(rowValue)) AndAlso rowValue(0) > 0)
        Catch ex As Exception
            Return False
        Finally
        End Try
    End Function

    Public Function cfOwnerOfAnyStateExists(ByVal strWorkflowId As String) As Boolean
        Try
            Dim rowValue As DataRow
            Dim strSQL As String = "SELECT count(1) FROM confsys.workflow_notification_config WHERE TXT_STATE_OWNER = 1 AND txt_workflow_id = '" & Replace(strWorkflowId, "'", "''") & "'"
            rowValue = objDataObject.getSQLDataRow(strSQL)

            Return (Not (IsNothing(rowValue)) AndAlso rowValue(0) > 0)
        Catch ex As Exception
            Return False
        Finally
        End Try
    End Function

    Public Function cfModifierOfWorkflowStateExists(ByVal strWorkflowId As String, ByVal strWorkflowState As String) As Boolean
        Try
            Dim rowValue As DataRow
            ' This mirrors the owner check with TXT_STATE_OWNER = 0, and the same null and
            ' multi-row cases apply.
            Dim strSQL As String = "SELECT count(1) FROM confsys.workflow_notification_config WHERE TXT_STATE_OWNER = 0 AND txt_state_id = " & _
                                    "(select txt_state_id from confsys.workflow_state_master where workflow_state_master.txt_state_display_name='" & Replace(strWorkflowState, "'", "''") & "') AND txt_workflow_id = '" & Replace(strWorkflowId, "'", "''") & "'"
            rowValue = objDataObject.getSQLDataRow(strSQL)

            Return (Not (IsNothing(rowValue)) AndAlso rowValue(0) > 0)
        Catch ex As Exception
            Return False
        Finally
        End Try
    End Function

    Public Function cfModifierOfAnyOtherStateExists(ByVal strWorkflowId As String, ByVal strExceptionState As String) As Boolean
        Try
            Dim rowValue As DataRow
            Dim strSQL As String = "SELECT count(1) FROM confsys.workflow_notification_config WHERE TXT_STATE_OWNER = 0 AND txt_state_id <> " & _
                                    "(select txt_state_id from confsys.workflow_state_master where workflow_state_master.txt_state_display_name='" & Replace(strExceptionState, "'", "''") & "') AND txt_workflow_id = '" & Replace(strWorkflowId, "'", "''") & "'"
            rowValue = objDataObject.getSQLDataRow(strSQL)

            Return (Not (IsNothing(rowValue)) AndAlso rowValue(0) > 0)
        Catch ex As Exception
            Return False
        Finally
        End Try
    End Function

    Public Function cfModifierOfAnyStateExists(ByVal strWorkflowId As String) As Boolean
        Try
            Dim rowValue As DataRow
            Dim strSQL As String = "SELECT count(1) FROM confsys.workflow_notification_config WHERE TXT_STATE_OWNER = 0 AND txt_workflow_id = '" & Replace(strWorkflowId, "'", "''") & "'"
            rowValue = objDataObject.getSQLDataRow(strSQL)

            Return (Not (IsNothing(rowValue)) AndAlso rowValue(0) > 0)
        Catch ex As Exception
            Return False
        Finally
        End Try
    End Function

    Public Function cfGetNotificationMailAddress(ByVal strNOTIFIGRPID As String) As DataTable
        Dim rowValue As DataTable = Nothing
        Try
            Dim strSql As String
            ' A null id makes Contains throw, which the Catch turns into Nothing.
            If strNOTIFIGRPID.Contains(",") = False Then
                strSql = "select TXT_EMAIL,USERNAME from confsys.CNFGTR_USER_DTLS t1,CNFGTR_GRP_USER t2 where t1.USERID = t2.USERID and t2.GRPID = '" & Replace(strNOTIFIGRPID, "'", "''") & "'"
            Else
                ' Quotes are doubled before the commas are expanded, so the quotes added here are
                ' not escaped. Example: G1,G2 becomes 'G1','G2'. Spaces are kept, so "G1, G2"
                ' yields ' G2', which matches only a group id that starts with a space.
                strNOTIFIGRPID = "'" & strNOTIFIGRPID.Replace("'", "''").Replace(",", "','") & "'"
                strSql = "select TXT_EMAIL,USERNAME from confsys.CNFGTR_USER_DTLS t1,CNFGTR_GRP_USER t2 where t1.USERID = t2.USERID and t2.GRPID IN (" & strNOTIFIGRPID & ")"
            End If

            rowValue = objDataObject.getSQLDataTable(strSql)

            If (Not IsNothing(rowValue)) Then
                Return rowValue
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function

    Public Function cfGetNotificationMailAddress(ByVal strNotifiFromGrp As String, ByVal strNotifiToGrp As String) As DataTable
        Try
            ' A null sender group hands the recipient list to the single-argument overload. When
            ' both arguments are Nothing, that overload's Contains throws, and it returns Nothing.
            If IsNothing(strNotifiFromGrp) Then
                Return cfGetNotificationMailAddress(strNotifiToGrp)
            End If

            If (Not IsNothing(strNotifiFromGrp) AndAlso Not IsNothing(strNotifiToGrp)) Then
                Dim strSql As String
                ' A single recipient group is queried as given. cfRemoveSenderGroup is applied
                ' only when the list contains a comma, before the quoting step.
                If strNotifiToGrp.Contains(",") = False Then
                    strSql = "select TXT_EMAIL,USERNAME from confsys.CNFGTR_USER_DTLS t1,CNFGTR_GRP_USER t2 where t1.USERID =t2.USERID and t2.GRPID = '" & Replace(strNotifiToGrp, "'", "''") & "'"
                Else
                    strNotifiToGrp = cfRemoveSenderGroup(strNotifiToGrp, strNotifiFromGrp)
                    strNotifiToGrp = "'" & strNotifiToGrp.Replace("'", "''").Replace(",", "','") & "'"
                    strSql = "select TXT_EMAIL,USERNAME from confsys.CNFGTR_USER_DTLS t1,CNFGTR_GRP_USER t2 where t1.USERID =t2.USERID and t2.GRPID IN (" & strNotifiToGrp & ")"
                End If

                Dim rowValue As DataTable
                rowValue = objDataObject.getSQLDataTable(strSql)
                If (Not IsNothing(rowValue)) Then
                    Return rowValue
                Else
                    Return Nothing
                End If
            Else
                ' A sender group with a null recipient group reaches here, and Exit Function
                ' returns Nothing, the default for a DataTable.
                Exit Function
            End If
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function

End Class
