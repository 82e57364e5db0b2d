Imports System.Data.OracleClient

Partial Public Class DataAccessClass

    ''' <summary>
    ''' Inserts the approval condition for a line of business.
    ''' </summary>
    ''' <returns>Value returned by the insert, or 0 if the condition already exists or an error occurs</returns>
    ''' <remarks></remarks>
    Public Function cfInsertLOBApprCondDataTable(ByVal strLVDirIndx As String, ByVal strLVApprCond As String, _
                                              ByVal numLVInsertTransID As Decimal, ByVal dtLVInsertDate As String, _
                                              ByRef strLVErrMsg As String) As Integer
        Dim strLVSQL As String
        Dim intLVReturnCode As Integer = 0
        Dim dtLVApprCond As DataTable
        Try

            ' Doubling each single quote keeps the directory index inside one SQL string literal;
            ' any row already stored under that index is enough to stop the insert.
            strLVSQL = "select * from CONFSYS.WORKFLOW_APPR_COND where TXT_DIR_INDX = '" & Replace(strLVDirIndx, "'", "''") & "'"

            dtLVApprCond = objDataObject.getSQLDataTable(strLVSQL)

            ' If dtLVApprCond comes back as Nothing, reading Rows raises an exception, which the
            ' Catch below turns into a 0 return. Exit Try jumps straight to the Return, so the
            ' caller receives 0 together with the "already defined" message.
            If dtLVApprCond.Rows.Count > 0 Then
                intLVReturnCode = 0
                strLVErrMsg = "Approval Condition for this LOB is already defined"
                Exit Try
            End If

            ' The insert date must be text in the form day/month/four-digit year followed by
            ' 24-hour time with seconds, because TO_DATE parses it with 'DD/MM/YYYY HH24:MI:SS'.
            ' The transaction id is concatenated unquoted as a number.
            strLVSQL = "insert into CONFSYS.WORKFLOW_APPR_COND(TXT_DIR_INDX,TXT_APPR_COND,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE) values('" & Replace(strLVDirIndx, "'", "''") & "','" & Replace(strLVApprCond, "'", "''") & "'," & numLVInsertTransID & ",TO_DATE('" & Replace(dtLVInsertDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS'))"

            ' The data object's result for the insert becomes the return value unless it reports
            ' an error on the next check.
            intLVReturnCode = objDataObject.ExecuteSQL(strLVSQL)

            ' The data object reports failure through its ErrorMessage property instead of
            ' throwing, so a non-empty message overrides whatever ExecuteSQL returned. strLVErrMsg
            ' is only written on failure paths; on success it keeps the caller's value.
            If Not objDataObject.ErrorMessage = "" Then
                intLVReturnCode = 0
                strLVErrMsg = objDataObject.ErrorMessage
            End If

        Catch ex As Exception
            ' Every exception is absorbed here: the caller never sees a throw, only 0 and the
            ' exception text in strLVErrMsg.
            intLVReturnCode = 0
            strLVErrMsg = ex.Message
        Finally

        End Try
        Return intLVReturnCode
    End Function

    ''' <summary>
    ''' Updates the approval condition for a line of business.
    ''' </summary>
    ''' <returns>Value returned by the update, or 0 if an error occurs</returns>
    ''' <remarks></remarks>
    Public Function cfUpdateLOBApprCondDataTable(ByVal strLVDirIndx As String, ByVal strLVApprCond As String, _
                                              ByVal numLVModifyTransID As Decimal, ByVal dtLVModifyDate As String, _
                                              ByRef strLVErrMsg As String) As Integer
        Dim strLVSQL As String
        Dim intLVReturnCode As Integer = 0
        Try
            ' There is no existence check, unlike the insert: every row with this directory index
            ' gets the new condition and the modify audit columns. The date string must again
            ' match 'DD/MM/YYYY HH24:MI:SS'.
            strLVSQL = "update CONFSYS.WORKFLOW_APPR_COND set TXT_APPR_COND = '" & Replace(strLVApprCond, "'", "''") & "' , NUM_MODIFY_TRANS_ID=" & numLVModifyTransID & " , DAT_MODIFY_DATE=TO_DATE('" & Replace(dtLVModifyDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS') where TXT_DIR_INDX = '" & Replace(strLVDirIndx, "'", "''") & "'"

            intLVReturnCode = objDataObject.ExecuteSQL(strLVSQL)

            ' As in the insert, a non-empty data-object error message forces the return to 0 and
            ' is copied to strLVErrMsg.
            If Not objDataObject.ErrorMessage = "" Then
                intLVReturnCode = 0
                strLVErrMsg = objDataObject.ErrorMessage
            End If

        Catch ex As Exception
            ' Exceptions are swallowed and reported only through the 0 return and strLVErrMsg.
            intLVReturnCode = 0
            strLVErrMsg = ex.Message
        Finally

        End Try
        Return intLVReturnCode
    End Function

    ''' <summary>
    ''' Function to validate States define for Workflow.
    ''' </summary>
    ''' <returns> boolean
    ''' </returns>
    ''' <remarks>  This execute query to check whether workflow are correctly define for application </remarks>
    Function cfValidateWorkflow(ByVal strLVStateName As String, ByVal strCVInitStateIDsToValidateWorkFlow As String) As Boolean
        Dim strLVSQL As String
        Dim drLVValidateWorkFlow As DataRow
        Try
            ' strCVInitStateIDsToValidateWorkFlow is placed verbatim inside IN (...), so the
            ' caller must pass an already quoted, comma-separated list of state names. The query
            ' counts how many of those names share the TXT_START_COMP_LINK_ID of strLVStateName.
            ' The scalar subquery must yield at most one row.
            strLVSQL = "SELECT COUNT(1) FROM CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_NAME IN (" & strCVInitStateIDsToValidateWorkFlow & ") AND TXT_START_COMP_LINK_ID=(SELECT TXT_START_COMP_LINK_ID FROM CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_NAME ='" & Replace(strLVStateName, "'", "''") & "')"
            drLVValidateWorkFlow = objDataObject.getSQLDataRow(strLVSQL)
            If Not IsNothing(drLVValidateWorkFlow) Then
                ' The result is True only for a count of exactly two. For example, if three names
                ' are listed and two of them share the given state's link id, the count is "2" and
                ' the result is True; if all three share it, the result is False.
                If drLVValidateWorkFlow(0).ToString = "2" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            ' Errors from the data layer are passed on to the caller rather than converted to
            ' False.
            Throw ex

        Finally

        End Try
    End Function

    ''' <summary>
    ''' Function to complete workflow.
    ''' </summary>
    ''' <returns> boolean
    ''' </returns>
    ''' <remarks>  This execute query to check whether workflow are correctly define for application </remarks>
    Function cfValidateWorkflowForCompletedState(ByVal strLVStateName As String, _
                                                 ByVal strCVInitStateIDsToValidateWorkFlow As String) As Boolean
        Dim strLVSQL As String
        Dim drLVValidateWorkFlow As DataRow

        Try
            ' This is the same count query as cfValidateWorkflow, with the same precondition that
            ' the caller supplies a ready-made quoted name list.
            strLVSQL = "SELECT COUNT(1) FROM CONFSYS.WORKFLOW_STATE_MASTER WHERE  TXT_STATE_NAME IN (" & strCVInitStateIDsToValidateWorkFlow & ")  AND TXT_START_COMP_LINK_ID=(SELECT TXT_START_COMP_LINK_ID FROM CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_NAME ='" & Replace(strLVStateName, "'", "''") & "')"
            drLVValidateWorkFlow = objDataObject.getSQLDataRow(strLVSQL)

            ' A COUNT aggregate yields one row, so column 0 holds the count. The result is True
            ' only when exactly one listed state shares the link id of strLVStateName.
            If drLVValidateWorkFlow(0).ToString = "1" Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception

            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Function to check workflow state whether it is initial state or not.
    ''' </summary>
    ''' <returns> boolean
    ''' </returns>
    ''' <remarks>  This execute query to check workflow state whether it is initial state or not</remarks>
    Function cfIsStartState(ByVal strLVStateName As String) As Boolean
        Try
            Dim strLVSQL As String
            Dim drLVStartComplLinkId As DataRow

            ' Only the presence of a matching row matters; the selected link id itself is never
            ' read. A state whose TXT_STATE_DISPLAY_NAME is null therefore counts as not a start
            ' state.
            strLVSQL = "SELECT TXT_START_COMP_LINK_ID FROM CONFSYS.WORKFLOW_STATE_MASTER  WHERE TXT_STATE_NAME ='" & Replace(strLVStateName, "'", "''") & "' AND TXT_STATE_DISPLAY_NAME IS NOT NULL"
            drLVStartComplLinkId = objDataObject.getSQLDataRow(strLVSQL)
            If Not IsNothing(drLVStartComplLinkId) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            Throw ex
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Function to get the target state names for rejection of a workflow state
    ''' </summary>
    ''' <returns> comma separated state names
    ''' </returns>
    ''' <remarks>  This execute query to get the states a rejection goes back to</remarks>
    Function cfGetTargetSatesforRejection(ByVal strLVWorkflowName As String, ByVal strLVStateName As String) As String

        Dim strLVSQL As String = ""
        Dim drLVStateName As DataRow = Nothing
        Dim dtLVGetTargetStateNames As DataTable = Nothing
        Dim strRejectedStateNames As String = ""
        Try
            ' The query resolves strLVStateName to its TXT_START_COMP_LINK_ID, finds the rejection
            ' dependency rules for that link id within the named workflow, and maps each rule's
            ' dependent id back to a state name through WORKFLOW_STATE_MASTER.
            strLVSQL = "SELECT T2.TXT_STATE_NAME FROM CONFSYS.WORKFLOW_APP_REJ_STAT_DEP_RULE T1,CONFSYS.WORKFLOW_STATE_MASTER T2,CONFSYS.WORKFLOW_MASTER T3"
            strLVSQL += " WHERE T1.TXT_WORKFLOW_ID = T3.TXT_WORKFLOW_ID AND T3.TXT_WORKFLOW_NAME = '" & Replace(strLVWorkflowName, "'", "''") & "'"
            strLVSQL += " AND T1.TXT_STATE_ID = (SELECT TXT_START_COMP_LINK_ID FROM CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_NAME = '" & Replace(strLVStateName, "'", "''") & "')"
            strLVSQL += " AND T1.TXT_APP_REJ_STAT_DEP_ID = T2.TXT_STATE_ID"

            dtLVGetTargetStateNames = objDataObject.getSQLDataTable(strLVSQL)

            If Not IsNothing(dtLVGetTargetStateNames) Then
                ' Each non-null name is appended followed by a comma, so rows "S1" and "S2" give
                ' "S1,S2," with a trailing comma. No rows give "".
                For Each drLVStateName In dtLVGetTargetStateNames.Rows
                    If Not IsDBNull(drLVStateName(0)) Then
                        strRejectedStateNames &= drLVStateName(0).ToString & ","
                    End If
                Next drLVStateName
                Return strRejectedStateNames
            Else
                Return ""
            End If

        Catch ex As Exception
            Throw ex

        Finally
            ' The result string is already built before this runs, so clearing the table here does
            ' not affect the returned value.
            If Not IsNothing(dtLVGetTargetStateNames) Then
                dtLVGetTargetStateNames.Clear()
                dtLVGetTargetStateNames = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Function to set rejected requests of a workflow back to active status
    ''' </summary>
    ''' <returns> 1 if updated successfully else 0
    ''' </returns>
    ''' <remarks> </remarks>
    Function csUpdateRejectedStatus(ByVal strLVGUID_WORKFLOW As String, Optional ByVal TransId As Decimal = 0) As Integer
        Dim strSql As String
        Try
            ' When IsWorkFlowTransaction is True, an outer caller owns the transaction, and this
            ' method neither begins, commits nor rolls back. Otherwise it wraps its own single
            ' update in a transaction.
            If Not IsWorkFlowTransaction = True Then
                objDataObject.BeginTransaction()
            End If
            ' The update reactivates ('A') every request currently in status 'R' whose TRANS_NO or
            ' TXT_DEAL_ID appears as a link id mapped to this workflow GUID. The join to
            ' WORKFLOW_STATE_MASTER restricts this to mappings whose link state exists there.
            strSql = "UPDATE INS.CNFGTR_REQUEST SET REQUEST_STATUS = 'A' ,NUM_MODIFY_TRANS_ID=" & TransId & " WHERE REQUESTID IN "
            strSql = strSql & " (SELECT REQUESTID FROM CNFGTR_REQUEST WHERE REQUEST_STATUS = 'R' AND (TRANS_NO IN (SELECT T1.TXT_LINK_ID FROM WORKFLOW_LINKID_MAPPING T1,WORKFLOW_STATE_MASTER T2 WHERE  T1.TXT_LINK_ID_STATE = T2.TXT_STATE_ID AND T1.TXT_WORKFLOW_GUID = '" & Replace(strLVGUID_WORKFLOW, "'", "''") & "')"
            strSql = strSql & " OR TXT_DEAL_ID IN (SELECT T1.TXT_LINK_ID FROM WORKFLOW_LINKID_MAPPING T1,WORKFLOW_STATE_MASTER T2 WHERE  T1.TXT_LINK_ID_STATE = T2.TXT_STATE_ID AND T1.TXT_WORKFLOW_GUID = '" & Replace(strLVGUID_WORKFLOW, "'", "''") & "')))"
            objDataObject.ExecuteSQL(strSql)

            ' The count returned by ExecuteSQL is ignored and success is judged only by
            ' ErrorMessage. The method therefore returns 1 even when no request matched.
            If Not objDataObject.ErrorMessage = "" Then
                If Not IsWorkFlowTransaction = True Then
                    objDataObject.RollBackTransaction()
                End If
                Return 0
            Else
                If Not IsWorkFlowTransaction = True Then
                    objDataObject.CommitTransaction()
                End If
                Return 1
            End If
        Catch ex As Exception
            ' On an exception the method rolls back only its own transaction; when
            ' IsWorkFlowTransaction is True, rollback is left to the outer owner.
            If Not IsWorkFlowTransaction = True Then
                objDataObject.RollBackTransaction()
            End If
            Throw ex
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Function to get the state for the WorkFlow.
    ''' </summary>
    ''' <returns> value saved in TXT_PAGE_ACTION column
    ''' </returns>
    ''' <remarks> 
    ''' Function to get the state for the WorkFlow.
    ''' </remarks>
    Function cfStateAction(ByVal strLVWorkflowID As String) As String
        Dim strLVSQL As String
        Dim drLVStateAction As DataRow
        Try
            ' The method returns the page action recorded for this workflow instance GUID. If no
            ' row is found, it returns an empty string.
            strLVSQL = "SELECT TXT_PAGE_ACTION FROM INS.WORKFLOW_TRANSACTION  WHERE  TXT_WORKFLOW_GUID='" & Replace(strLVWorkflowID, "'", "''") & "'"
            drLVStateAction = objDataObject.getSQLDataRow(strLVSQL)
            ' A data-layer error is turned into an exception here, so an empty return means "no
            ' row", not "query failed".
            If objDataObject.ErrorMessage <> "" Then Throw New Exception(objDataObject.ErrorMessage)

            If Not IsNothing(drLVStateAction) Then
                Return drLVStateAction(0).ToString
            Else
                Return ""
            End If

        Catch ex As Exception
            Throw
        Finally

        End Try
    End Function
    ''' <summary>
    ''' Function to check valid transaction id
    ''' </summary>
    ''' <returns> True if valid transaction else False
    ''' </returns>
    ''' <remarks> 
    ''' Function to check valid transaction id
    ''' </remarks>
    Function cfCheckWorkflowTransaction(ByVal strLVTransactionID As String) As Boolean
        'to check whether the data is transaction id or not 
        Dim strLVSQL As String
        Dim drLVCheckWorkflowTranId As DataRow
        Try
            ' The mapping row must both carry this exact link id and point to a state present in
            ' WORKFLOW_STATE_MASTER. A link id whose state is missing from the master therefore
            ' returns False.
            strLVSQL = "SELECT T1.TXT_LINK_ID FROM WORKFLOW_LINKID_MAPPING T1,WORKFLOW_STATE_MASTER T2  WHERE T1.TXT_LINK_ID_STATE = T2.TXT_STATE_ID AND T1.TXT_LINK_ID = '" & Replace(strLVTransactionID, "'", "''") & "'"

            drLVCheckWorkflowTranId = objDataObject.getSQLDataRow(strLVSQL)
            ' Data-layer errors become exceptions, and the bare Throw below passes them up
            ' unchanged.
            If objDataObject.ErrorMessage <> "" Then Throw New Exception(objDataObject.ErrorMessage)

            If Not IsNothing(drLVCheckWorkflowTranId) Then
                If Not IsDBNull(drLVCheckWorkflowTranId(0)) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Throw
        End Try
    End Function
    ''' <summary>
    ''' Function to check whether workflow State is already in complete state or not 
    ''' This is to add only distinct state in the workflow
    ''' </summary>
    ''' <returns> true if already inserted in db else false
    ''' </returns>
    ''' <remarks> 
    ''' 
    ''' </remarks>
    Function cfCompleteState(ByVal strCVWorkflowName As String, ByVal strLVWorkFlowGUID As String, ByVal strLVState As String) As Boolean

        Dim strLVSQL As String
        Dim dtLVGetAllCompletedStateResultMain_SUB As DataTable

        Try
            ' The query counts completed-state rows for this GUID whose state id equals the id of
            ' the state named strLVState.
            strLVSQL = "SELECT COUNT(1) FROM INS.WORKFLOW_COMPLETED_STATE WHERE TXT_WORKFLOW_GUID='" & Replace(strLVWorkFlowGUID, "'", "''") & "' AND TXT_COMPLETED_STATE_ID=(SELECT txt_state_id FROM confsys.workflow_state_master WHERE txt_state_name = '" & Replace(strLVState, "'", "''") & "')"
            dtLVGetAllCompletedStateResultMain_SUB = objDataObject.getSQLDataTable(strLVSQL)
            If objDataObject.ErrorMessage <> "" Then Throw New Exception(objDataObject.ErrorMessage)
            If Not IsNothing(dtLVGetAllCompletedStateResultMain_SUB) Then
                ' Column 0 holds the count, compared with late binding. Any count above zero means
                ' the state is already recorded as completed, and the result is True.
                If dtLVGetAllCompletedStateResultMain_SUB.Rows(0)(0) > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            Throw
        End Try

    End Function

    ''' <summary>
    ''' Reopens the dependent states of a workflow after a rejection: marks visited states as repeated,
    ''' removes them from INS.WORKFLOW_COMPLETED_STATE and restores the old transaction for endorsements
    ''' </summary>
    ''' <remarks> 
    ''' </remarks>

    Sub ProcessDataWhenFetchAfterRejection(ByVal strLVWorkflowName As String, ByVal strLVWorkflowGUID As String, Optional ByVal numLVInsertTransID As Decimal = 0)
        Dim strLVSQL As String
        Dim drVLStateDependent As DataRow
        Dim drInsertData As DataRow
        Dim dtLVGetTargetStateNameID As DataTable
        Dim numLVIteration As Integer = 0
        Dim strLVOtherStateToInsert As String = ""
        Dim strLVStateId As String
        Dim strLVDependantStateID As String
        Dim strLVLinkIDState As String
        Dim oldTransaction As String, strLVConvertedTransactionID As String
        Dim dtResult As DataTable
        Try
            ' Transaction ownership follows the same IsWorkFlowTransaction rule as
            ' csUpdateRejectedStatus. Every statement below runs in one transaction, so a failure
            ' at any step undoes all of them when this method owns it.
            If Not IsWorkFlowTransaction = True Then
                objDataObject.BeginTransaction()
            End If
            'Code added for reversing NILENDORSEMENT flag 
            strLVSQL = "select TXT_OTHER_STATE_INFO from ins.WORKFLOW_LINKID_MAPPING where TXT_WORKFLOW_GUID = '" & Replace(strLVWorkflowGUID, "'", "''") & "' and TXT_OTHER_STATE_INFO is not null"
            ' Only the text before the first underscore is kept; for example,
            ' "NOTNILENDORSEMENT_COMPLETED" becomes "NOTNILENDORSEMENT". A value without an
            ' underscore makes InStr return 0 and Left receive -1, which raises an exception and
            ' leads to rollback.
            drVLStateDependent = objDataObject.getSQLDataRow(strLVSQL)

            If Not IsNothing(drVLStateDependent) Then
                If Not IsDBNull(drVLStateDependent("TXT_OTHER_STATE_INFO")) Then
                    numLVIteration = InStr(drVLStateDependent("TXT_OTHER_STATE_INFO"), "_")
                    strLVOtherStateToInsert = Left(drVLStateDependent("TXT_OTHER_STATE_INFO"), numLVIteration - 1)
                End If
            End If

            ' The query selects the rejection dependency rules of the named workflow whose rule
            ' state matches the link id of this instance's current state. Each row pairs that link
            ' id with a dependent state id that must be reopened.
            strLVSQL = "SELECT t1.TXT_STATE_ID,t1.TXT_APP_REJ_STAT_DEP_ID FROM confsys.workflow_app_rej_stat_dep_rule t1,confsys.workflow_state_master t2,confsys.workflow_master t3,ins.workflow_state_transition t4 " & _
            "WHERE t1.txt_workflow_id = t3.txt_workflow_id AND t3.txt_workflow_name = '" & Replace(strLVWorkflowName, "'", "''") & "' AND t1.TXT_STATE_ID = t2.TXT_START_COMP_LINK_ID and t2.txt_state_id = t4.TXT_CURRENT_STATE_ID and t4.TXT_WORKFLOW_GUID = '" & Replace(strLVWorkflowGUID, "'", "''") & "'"
            dtLVGetTargetStateNameID = objDataObject.getSQLDataTable(strLVSQL)

            If Not IsNothing(dtLVGetTargetStateNameID) Then
                For Each drInsertData In dtLVGetTargetStateNameID.Rows
                    ' Rules missing either id are skipped entirely: no repeat marking, no deletion
                    ' and no endorsement handling for that row.
                    If Not IsDBNull(drInsertData("TXT_APP_REJ_STAT_DEP_ID")) And Not IsDBNull(drInsertData("TXT_STATE_ID")) Then
                        strLVStateId = drInsertData("TXT_STATE_ID")
                        strLVDependantStateID = drInsertData("TXT_APP_REJ_STAT_DEP_ID")
                        ' The query finds every state this instance has visited whose link id
                        ' equals the dependent id.
                        strLVSQL = "select t1.TXT_VISITED_STATE_ID from ins.WORKFLOW_STATE_TRANSITION_DTLS t1,confsys.workflow_state_master t2 where t1.TXT_WORKFLOW_GUID = '" & Replace(strLVWorkflowGUID, "'", "''") & "' and t1.TXT_VISITED_STATE_ID = t2.TXT_STATE_ID and t2.TXT_START_COMP_LINK_ID = '" & strLVDependantStateID & "'"
                        dtResult = objDataObject.getSQLDataTable(strLVSQL)
                        If Not IsNothing(dtResult) Then
                            For Each drVLStateDependent In dtResult.Rows
                                strLVLinkIDState = drVLStateDependent("TXT_VISITED_STATE_ID")
                                ' Each visited state is flagged as a repeat and stamped with the
                                ' modify transaction id. Any error aborts the whole method.
                                strLVSQL = "update ins.WORKFLOW_STATE_TRANSITION_DTLS set TXT_IS_REPETE_STATE = '1', NUM_MODIFY_TRANS_ID= " & numLVInsertTransID & " where TXT_VISITED_STATE_ID = '" & strLVLinkIDState & "' and TXT_WORKFLOW_GUID = '" & Replace(strLVWorkflowGUID, "'", "''") & "'"
                                objDataObject.ExecuteSQL(strLVSQL)
                                If Not objDataObject.ErrorMessage = "" Then Throw New Exception(objDataObject.ErrorMessage)
                            Next
                        End If
                        ' Removing the dependent id from the completed states means it no longer
                        ' counts as completed for this GUID.
                        strLVSQL = "delete from ins.WORKFLOW_COMPLETED_STATE where TXT_WORKFLOW_GUID = '" & Replace(strLVWorkflowGUID, "'", "''") & "' and TXT_COMPLETED_STATE_ID = '" & strLVDependantStateID & "'"
                        objDataObject.ExecuteSQL(strLVSQL)
                        If Not objDataObject.ErrorMessage = "" Then Throw New Exception(objDataObject.ErrorMessage)

                        ' This block runs once per rule row. After the first pass has pointed the
                        ' mapping back to the old transaction, later passes repeat the lookup
                        ' against whatever TXT_LINK_ID the mapping then holds.
                        If strLVOtherStateToInsert = "NOTNILENDORSEMENT" Then
                            strLVSQL = "select t1.TRANSACTION_ID,t1.TRANSACTION_ID_OLD from ins.cnfgtr_tran_stat_hist t1,ins.WORKFLOW_LINKID_MAPPING t2 where t1.TRANSACTION_ID = t2.TXT_LINK_ID and t2.TXT_WORKFLOW_GUID = '" & Replace(strLVWorkflowGUID, "'", "''") & "' and t2.TXT_OTHER_STATE_INFO='NOTNILENDORSEMENT_COMPLETED'"
                            drVLStateDependent = objDataObject.getSQLDataRow(strLVSQL)
                            If Not IsNothing(drVLStateDependent) Then
                                If Not IsDBNull(drVLStateDependent("TRANSACTION_ID")) And Not IsDBNull(drVLStateDependent("TRANSACTION_ID_OLD")) Then
                                    strLVConvertedTransactionID = drVLStateDependent("TRANSACTION_ID")
                                    oldTransaction = drVLStateDependent("TRANSACTION_ID_OLD")
                                    ' The mapping's link id is switched from the converted
                                    ' transaction back to TRANSACTION_ID_OLD, and the next
                                    ' statement marks that old transaction active ('A'). Both
                                    ' steps happen only when the history row has non-null ids.
                                    strLVSQL = "update ins.WORKFLOW_LINKID_MAPPING set TXT_LINK_ID='" & oldTransaction & "',NUM_MODIFY_TRANS_ID = " & numLVInsertTransID & " where TXT_WORKFLOW_GUID = '" & Replace(strLVWorkflowGUID, "'", "''") & "' and TXT_LINK_ID='" & strLVConvertedTransactionID & "'"
                                    objDataObject.ExecuteSQL(strLVSQL)
                                    If Not objDataObject.ErrorMessage = "" Then Throw New Exception(objDataObject.ErrorMessage)
                                    strLVSQL = "update ins.cnfgtr_d_all_transactions set active_flag='A',NUM_MODIFY_TRANS_ID= " & numLVInsertTransID & " where trans_id = '" & oldTransaction & "'"
                                    objDataObject.ExecuteSQL(strLVSQL)
                                    If Not objDataObject.ErrorMessage = "" Then Throw New Exception(objDataObject.ErrorMessage)
                                End If
                            End If
                        End If
                    End If
                Next drInsertData
            End If
            ' The commit happens only after every rule row has been processed without an
            ' exception.
            If Not IsWorkFlowTransaction = True Then
                objDataObject.CommitTransaction()
            End If

        Catch ex As Exception
            If Not IsWorkFlowTransaction = True Then
                objDataObject.RollBackTransaction()
            End If
            ' The exception is rethrown after any rollback, so callers still see the failure.
            Throw (ex)
        End Try

    End Sub

    Public Function getEscalationParentDetail(ByVal strLVIncomingGrpName As String) As datatable
        Dim strLVSQL As String
        Dim dtLVResult As New datatable

        ' The child name is upper-cased before matching, so the lookup ignores the case of the
        ' incoming group name. Parents come back in ascending PRIORITY order.
        strLVSQL = "select PARENT_NAME,PRIORITY from confsys.CNFGTR_MULTIPLE_PARENT where CHILD_NAME='" & Replace(strLVIncomingGrpName.ToUpper, "'", "''") & "' order by PRIORITY"
        dtLVResult = objDataObject.getSQLDataTable(strLVSQL)

        ' With no Try block, any exception from the data object propagates to the caller. The
        ' table is returned exactly as the data object produced it.
        Return dtLVResult

    End Function

    ''' <summary>
    ''' Gets product field from SILVERLIGHT_WORKFLOW_MAP table.
    ''' </summary>
    ''' <returns> DataTable
    ''' </returns>
    ''' <remarks>  Gets product field from SILVERLIGHT_WORKFLOW_MAP table</remarks>
    Function cfGetGroupChildDetailsDataTable(ByVal strMapId As String) As DataTable
        Dim strLVSqlStmt As String
        Dim dtLVSilverLightWorkflow As DataTable

        Try
            ' The query joins each map entry to the index code map by product code, then to the
            ' node master by product index, to pick up NODECAP. DISTINCT collapses duplicate rows
            ' produced by the joins.
            strLVSqlStmt = " select distinct TXT_MAP_ID,TXT_SILVERLIGHT_URL,NUM_PRODUCT_CODE ,NODECAP " & _
            " from CONFSYS.WF_SILVERLIGHT_WORKFLOW_MAP T1,uw_index_code_map T2,CONFSYS.cnfgtr_node_mstr T3 " & _
            " where T1.NUM_PRODUCT_CODE=T2.PRODCODE and T2.PRODINDEX=T3.NODEINDX and TXT_MAP_ID='" & Replace(strMapId, "'", "''") & "'"
            dtLVSilverLightWorkflow = objDataObject.getSQLDataTable(strLVSqlStmt)

            If Not IsNothing(dtLVSilverLightWorkflow) Then
                Return dtLVSilverLightWorkflow
            Else
                Return Nothing
            End If

        Catch ex As Exception

            ' Every exception is swallowed and returned as Nothing, so a caller cannot tell a
            ' failed query from a Nothing result of getSQLDataTable.
            Return Nothing
        End Try
    End Function
End Class
