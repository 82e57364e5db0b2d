' Holds the data-access routines for a database-backed approval workflow. They decide whether a
' user group should receive a notification for a state action, record completed states and mark a
' workflow complete, give a workflow its "W" sequence id, validate a system id and close pending
' notifications. Each routine builds SQL text by concatenation and runs it through objDataObject;
' EscapeSqlText doubles quotes in the embedded values. The routines are linked by the workflow
' transaction id (TXT_WF_TRANS_ID), which csUpdateWFSequenceNo assigns and most other queries use
' to look up the workflow. csUpdateWFCompletedStatus counts the completed-state rows that
' cfInserCompletedState writes.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Data.OracleClient
Imports System.Web.UI.WebControls
Imports System.Web
Imports Microsoft.VisualBasic
Imports System.DBNull
Imports System.Math
Imports System.Data.Common
Imports System.EventArgs
Imports System.Data.SqlClient
Imports System.Security.Cryptography.CryptographicException

Partial Public Class DataAccessClass

    ' Gets the state names of states on which notification is needed to display
    Public Function cfGetStateforNotificationFetchToEnable(ByVal strLVWorkFlowGUID As String) As DataTable

        ' Any exception, and a Nothing result from getSQLDataTable, both give Nothing, so callers
        ' cannot tell a failed query from an unknown workflow.
        Try
            Dim strSQL As String
            Dim dtStates As DataTable

            ' The workflow id comes from a scalar subquery on the transaction row. If several
            ' transaction rows share the id, Oracle raises an error, which the Catch turns into
            ' Nothing.
            strSQL = "SELECT b.TXT_STATE_NAME FROM CONFSYS.WORKFLOW_NOTIFICATION_CONFIG a, CONFSYS.WORKFLOW_STATE_MASTER b WHERE TXT_WORKFLOW_ID=(SELECT TXT_WORKFLOW_ID FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WF_TRANS_ID='" & EscapeSqlText(strLVWorkFlowGUID) & "') AND a.TXT_STATE_ID=b.TXT_STATE_ID"

            dtStates = objDataObject.getSQLDataTable(strSQL)

            If IsNothing(dtStates) = False Then
                Return dtStates
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function

    ' '''<summary>
    ' '''Used to get the notification has been given to current action and send to be send
    ' '''</summary>
    Public Function cfNotificationNeeded(ByVal strLVStateAction As String, ByVal strLVWorkFlowGUID As String, ByVal strLVUserGrpID As String, Optional ByRef boolLVTransPermitted As Boolean = False) As Boolean

        ' Flags used by the final decision: boolCurGrpOwnOne means this group is a configured
        ' state owner, boolApprPend means some other group is, boolCurGrpOwnZero means this group
        ' is a non-owner recipient, and boolCurGrpIsoners means a pending notification already
        ' reaches this group.
        Dim boolGrpIsOwner As Boolean
        Dim boolOwner As Boolean
        Dim boolCurGrpOwnOne As Boolean
        Dim boolApprPend As Boolean
        Dim boolCurGrpOwnZero As Boolean
        Dim boolCurGrpIsoners As Boolean

        ' The approval parameter is read once and used both by the early proposal check and by the
        ' owner branch below.
        Dim boolApprovalParameter As Boolean = getWorkFlowApprovalParameter()

        ' This check runs before the Try, so an exception from this query reaches the caller
        ' instead of becoming False. Any request row for this workflow and group whose flag is "T"
        ' (any case) suppresses the notification.
        If boolApprovalParameter = True AndAlso strLVStateAction = "CREATE_NEWPROPOSAL" Then
            Dim strLVSQL As String = "select isapprovedandmodify from ins.cnfgtr_request c where c.txt_workflow_appr_guid='" + EscapeSqlText(strLVWorkFlowGUID) + "' and c.grpid='" + EscapeSqlText(strLVUserGrpID) + "'"
            Dim dtlvresult As DataTable = objDataObject.getSQLDataTable(strLVSQL)
            If IsNothing(dtlvresult) = False AndAlso dtlvresult.Rows.Count > 0 Then
                For Each rw As DataRow In dtlvresult.Rows
                    If rw(0).ToString().ToUpper() = "T" Then
                        Return False
                    End If
                Next
            End If
        End If

        boolOwner = False
        boolCurGrpOwnOne = False
        boolCurGrpOwnZero = False
        boolGrpIsOwner = False
        boolApprPend = False
        boolCurGrpIsoners = False

        Try
            Dim strLVSQL, strMessage As String
            Dim dtCheck, dtGroupOwner As DataTable
            Dim strGroupOwner As String
            Dim drResult As DataRow
            Dim arrString() As String
            Dim strGroupName As String
            Dim drTrans, drLVRows As DataRow
            Dim drowSet() As DataRow

            Dim dtOwnerEntries As DataTable
            Dim strOwnerGrpIDs, strOwnerStateIDs As String
            Dim drOwnerEntry As DataRow


            ' A Nothing or blank workflow id returns False before any query runs.
            If IsNothing(strLVWorkFlowGUID) = True OrElse strLVWorkFlowGUID.Trim = "" Then
                Return False
            Else
                dtGroupOwner = cfGetOwnerGroupForWorlflow(strLVWorkFlowGUID, strLVUserGrpID)

                ' An owner counts as assigned only when the first cell of the first row is not
                ' DBNull.
                If IsNothing(dtGroupOwner) = False AndAlso dtGroupOwner.Rows.Count > 0 AndAlso IsDBNull(dtGroupOwner.Rows(0)(0)) = False Then ''Owner IS assigned

                    ' With the approval parameter on and several owner rows, the group is an owner
                    ' if it matches any row. In every other case only the first row is compared.
                    If boolApprovalParameter = True Then

                        'Interrim  check
                        If dtGroupOwner.Rows.Count > 1 Then
                            For Each drLVRows In dtGroupOwner.Rows
                                If drLVRows(0).ToString = strLVUserGrpID Then
                                    boolGrpIsOwner = True
                                    Exit For
                                End If
                            Next

                            ' Ids of exactly 36 characters end the check here for an owning group.
                            ' A short id such as "W1523" from csUpdateWFSequenceNo goes on to the
                            ' configuration checks.
                            If (boolGrpIsOwner And strLVWorkFlowGUID.Length = 36) Then
                                Return False
                            End If

                        Else
                            strGroupOwner = dtGroupOwner.Rows(0)(0).ToString
                            boolGrpIsOwner = (strLVUserGrpID = strGroupOwner)

                            If (boolGrpIsOwner And strLVWorkFlowGUID.Length = 36) Then
                                Return False
                            End If
                        End If

                    Else
                        strGroupOwner = dtGroupOwner.Rows(0)(0).ToString
                        boolGrpIsOwner = (strLVUserGrpID = strGroupOwner)

                        If (boolGrpIsOwner And strLVWorkFlowGUID.Length = 36) Then
                            Return False
                        End If
                    End If

                Else ''Owner IS NOT assigned
                    ''AND the ROW record IS NOT present
                    ''meaning proposal just generated
                    If (strLVWorkFlowGUID.Length = 36) Then  ''proposal id meaning the notification@ reviewerlevel WILL be already present
                        ' With no owner row, only a 36-character id returns early. Any other id
                        ' falls through to the configuration query.
                        Return False
                    End If
                    ''if propsoal ID NOT present
                    ''meaning it is a fresh entry
                    ''thus the OwnerGrp from CONFSYS.WORKFLOW_NOTIFICATION_CONFIG(STATE_OWNER=1) WILL have to be considered
                End If

                ''==========================================================================================
                strLVSQL = "SELECT a.TXT_NOTIFI_GRP_ID ROLES,a.TXT_STATE_OWNER OWNER " & _
                             "FROM CONFSYS.WORKFLOW_NOTIFICATION_CONFIG a " & _
                             "WHERE a.TXT_WORKFLOW_ID=(SELECT TXT_WORKFLOW_ID FROM INS.WORKFLOW_TRANSACTION " & _
                                                                             "WHERE TXT_WF_TRANS_ID='" & EscapeSqlText(strLVWorkFlowGUID) & "') " & _
                                                                             "AND a.TXT_STATE_ID=(SELECT TXT_STATE_ID FROM CONFSYS.WORKFLOW_STATE_MASTER " & _
                                                                                                                        "WHERE TXT_STATE_NAME='" & EscapeSqlText(strLVStateAction) & "') " & _
                                                                             "AND NOT a.TXT_NOTIFI_GRP_ID IS NULL"
                ' Fetches each notification group list and its owner flag for this workflow and
                ' state action. The group column can hold several comma-separated ids.
                dtCheck = objDataObject.getSQLDataTable(strLVSQL)

                If IsNothing(dtCheck) = False AndAlso dtCheck.Rows.Count > 0 Then

                    Dim dtLVData As DataTable

                    ' Flattens group lists into one row per group. For example, ROLES ",G1, G2,"
                    ' with OWNER "1" is trimmed to "G1, G2" and split into G1 and G2, each with
                    ' owner "1". Empty pieces, such as those from "G1,,G2", are skipped.
                    dtLVData = New DataTable
                    dtLVData.Columns.Add(New DataColumn("GROUP", Type.GetType("System.String")))
                    dtLVData.Columns.Add(New DataColumn("OWNER", Type.GetType("System.String")))

                    For Each drResult In dtCheck.Rows
                        arrString = drResult("ROLES").ToString.Trim().Trim(",").Split(",")

                        For Each strGroupName In arrString
                            If strGroupName.Trim() <> "" Then
                                drTrans = dtLVData.NewRow()
                                drTrans("GROUP") = strGroupName.Trim().ToString()
                                drTrans("OWNER") = drResult("OWNER").ToString()
                                dtLVData.Rows.Add(drTrans)
                            End If
                        Next
                    Next
                    ' Replaces the query result so that the filters below match whole group ids
                    ' instead of comma lists.
                    dtCheck = dtLVData
                End If

                If IsNothing(dtCheck) = False AndAlso dtCheck.Rows.Count > 0 Then

                    ' For example, rows (G1,1) and (G2,0) with user group G2 give boolOwner True,
                    ' boolCurGrpOwnOne False, boolApprPend True and boolCurGrpOwnZero True.
                    drowSet = dtCheck.Select("OWNER='1'")
                    boolOwner = drowSet.Length > 0

                    drowSet = dtCheck.Select("GROUP='" & strLVUserGrpID & "' AND OWNER='1'")
                    boolCurGrpOwnOne = drowSet.Length > 0

                    drowSet = dtCheck.Select("GROUP<>'" & strLVUserGrpID & "' AND OWNER='1'")
                    boolApprPend = drowSet.Length > 0

                    drowSet = dtCheck.Select("GROUP='" & strLVUserGrpID & "' AND OWNER='0'")
                    boolCurGrpOwnZero = drowSet.Length > 0

                    ' A group found as owner by cfGetOwnerGroupForWorlflow is treated as the
                    ' configured owner only when no group at all is marked as owner for this
                    ' state.
                    If boolCurGrpOwnOne = False And boolApprPend = False And boolGrpIsOwner = True Then
                        boolCurGrpOwnOne = True
                    End If

                    ' Only a group listed as a non-owner recipient gets the pending-notification
                    ' checks below.
                    If boolCurGrpOwnOne = False And boolCurGrpOwnZero = True Then

                        If boolGrpIsOwner = False Then

                            ''code FOR AS STATE_OWNER=0
                            strLVSQL = "SELECT txt_state_id,txt_notifi_grp_id FROM confsys.workflow_notification_config " & _
                                              "WHERE txt_workflow_id=(SELECT TXT_WORKFLOW_ID FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WF_TRANS_ID='" & EscapeSqlText(strLVWorkFlowGUID) & "') AND txt_state_owner = 1 AND NOT txt_notifi_grp_id IS NULL"
                            ' Loads the owner entries of every state in this workflow, not only
                            ' the current one.
                            dtOwnerEntries = objDataObject.getSQLDataTable(strLVSQL)
                            If IsNothing(dtOwnerEntries) = False AndAlso dtOwnerEntries.Rows.Count > 0 Then
                                strOwnerStateIDs = ""
                                strOwnerGrpIDs = ""
                                For Each drOwnerEntry In dtOwnerEntries.Rows
                                    strOwnerStateIDs = strOwnerStateIDs & drOwnerEntry(0).ToString & ","
                                    strOwnerGrpIDs = strOwnerGrpIDs & drOwnerEntry(1).ToString & ","
                                Next

                                ' Example: rows (S1,G1) and (S2,G2) give strOwnerStateIDs 'S1','S2' and
                                ' strOwnerGrpIDs 'G1','G2'. A group value that itself holds commas is
                                ' split into separate literals here.
                                strOwnerStateIDs = "'" & (strOwnerStateIDs.Trim(",")).Replace(",", "','") & "'"
                                strOwnerGrpIDs = "'" & (strOwnerGrpIDs.Trim(",")).Replace(",", "','") & "'"

                                ' Counts PENDING notifications addressed to this group that belong
                                ' to an owner state. The addressee must also appear among the
                                ' owner groups.
                                strLVSQL = "SELECT count(1) FROM ins.workflow_notification_trans " & _
                                                                    "WHERE txt_workflow_guid='" & EscapeSqlText(strLVWorkFlowGUID) & "' " & _
                                                                    "AND txt_notif_to_grp = '" & EscapeSqlText(strLVUserGrpID) & "' AND txt_state_id IN (" & strOwnerStateIDs & ") " & _
                                                                    "AND txt_notifi_status = 'PENDING' AND txt_notif_to_grp IN (" & strOwnerGrpIDs & ")"

                                drResult = objDataObject.getSQLDataRow(strLVSQL)

                                ' With Option Strict Off the Object cell is compared numerically
                                ' with 0 at run time.
                                If IsNothing(drResult) = False AndAlso drResult(0) > 0 Then
                                    boolCurGrpIsoners = True
                                End If

                            End If

                        ElseIf boolGrpIsOwner = True And boolApprPend = True Then
                            ''This part is for reviewer level logic

                            strMessage = ""
                            ' Reviewer case: this group owns the workflow while other groups are
                            ' configured owners. Their names are joined; for example, G1 and G3
                            ' become 'G1','G3'. The leading comma is removed by the Trim.
                            drowSet = dtCheck.Select("OWNER='1'")
                            For Each drLVRows In drowSet
                                strMessage = strMessage & "," & drLVRows("GROUP")
                            Next
                            strMessage = "'" & (strMessage.Trim(",")).Replace(",", "','") & "'"

                            strLVSQL = "SELECT count(1) FROM ins.workflow_notification_trans " & _
                                                                "WHERE txt_workflow_guid='" & EscapeSqlText(strLVWorkFlowGUID) & "' " & _
                                                                "AND txt_notif_to_grp = '" & EscapeSqlText(strLVUserGrpID) & "' AND txt_notif_from_grp IN (" & strMessage & ") " & _
                                                                "AND txt_notifi_status = 'PENDING'"

                            drTrans = objDataObject.getSQLDataRow(strLVSQL)

                            If IsNothing(drTrans) = False AndAlso drTrans(0) > 0 Then
                                boolCurGrpIsoners = True
                            Else
                                ' Without a pending notification from an owner group, the flag is
                                ' cleared. Because boolApprPend is True here, the cascade then
                                ' returns True without setting boolLVTransPermitted.
                                boolCurGrpOwnZero = False
                            End If

                        End If

                    End If

                ElseIf IsNothing(dtGroupOwner) = True OrElse dtGroupOwner.Rows.Count > 0 Then
                    ''the condition here means that the dtcheck is Nothing, and dtgroup is >0, 
                    ''hence the conditions are neither 1st lvl, nor non-1st level reviewer.
                    ''i.e 2nd level reviewer cannot see any work before 1st level takes an action.
                    Return False
                End If


                ' The order of these tests sets the priority. In the G2 example above,
                ' boolCurGrpOwnZero gives True, and boolLVTransPermitted reports whether a pending
                ' owner notification reached G2.
                If boolCurGrpOwnOne = True Then  '' Owning Group Then NO Notification
                    Return False

                ElseIf boolCurGrpOwnZero = True Then '' Non Owning Group with Any PENDING Approvals
                    boolLVTransPermitted = boolCurGrpIsoners

                    Return True

                ElseIf boolApprPend = True Then
                    Return True

                ElseIf boolGrpIsOwner = True Then
                    Return False
                End If


                ' Reached when no flag is set, for example a fresh entry whose state has only
                ' groups other than the current one marked as non-owners.
                Return True
            End If


        Catch ex As Exception

            ' Any exception is reported as "no notification needed".
            Return False
        Finally

        End Try
    End Function
    ' '''<summary>
    ' '''For committee related state change check whether complete or not
    ' '''</summary>
    Public Sub cfInserCompletedState(ByVal strLVWORKFLOW_GUID As String, ByVal strLVCurrentStateName As String, _
                                     ByVal strStateComplete As String, ByVal numLVInsertTransID As Decimal, ByVal dtLVInsertDate As String, Optional ByVal strLVOtherStateInfo As String = "")
        Try
            Dim strSQL, strLVOn As String
            Dim dtStateData As DataTable
            Dim dtDependableStates As DataTable
            Dim drLVDependableState As DataRow
            Dim dvStateData As DataView

            ' Takes a snapshot of the states already recorded as completed for this workflow, with
            ' their names resolved from the state master.
            strSQL = "SELECT TXT_COMPLETED_STATE_ID,(SELECT TXT_STATE_NAME FROM CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_ID=TXT_COMPLETED_STATE_ID) TXT_STATE_NAME FROM INS.WORKFLOW_COMPLETED_STATE WHERE TXT_WORKFLOW_GUID ='" & EscapeSqlText(strLVWORKFLOW_GUID) & "'"

            dtStateData = objDataObject.getSQLDataTable(strSQL)
            If IsNothing(dtStateData) = False Then
                dvStateData = dtStateData.DefaultView
                dvStateData.RowFilter = "TXT_STATE_NAME='" & strLVCurrentStateName & "'"
                ' Only the exact text "Complete" records the current state. Its dependent states
                ' are then taken from rules with TXT_ON_COMPLETE '0'; any other value uses only
                ' the rules with '1' and records nothing for the current state.
                If strStateComplete = "Complete" Then

                    If dvStateData.Count = 0 Then
                        ' dtLVInsertDate must match the DD/MM/YYYY HH24:MI:SS format, or TO_DATE
                        ' raises an error, which the Catch rethrows.
                        strSQL = "INSERT INTO INS.WORKFLOW_COMPLETED_STATE(TXT_WORKFLOW_GUID ,TXT_COMPLETED_STATE_ID,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE ) VALUES('" & EscapeSqlText(strLVWORKFLOW_GUID) & "',(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & EscapeSqlText(strLVCurrentStateName) & "')," & numLVInsertTransID & ",TO_DATE('" & EscapeSqlText(dtLVInsertDate) & "','DD/MM/YYYY HH24:MI:SS'))"
                        objDataObject.ExecuteSQL(strSQL)
                        ' The insert reaches only the database; the view still holds the snapshot
                        ' rows, and clearing the filter makes all of them visible again.
                        dvStateData.RowFilter = Nothing

                    End If
                    strSQL = "SELECT TXT_COMP_STATE_DEP_ID FROM CONFSYS.WORKFLOW_COMP_STATE_DEP_RULE WHERE TXT_STATE_ID = (Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_NAME= '" & EscapeSqlText(strLVCurrentStateName) & "') And TXT_WORKFLOW_ID = (Select TXT_WORKFLOW_ID From INS.WORKFLOW_TRANSACTION Where TXT_WF_TRANS_ID='" & EscapeSqlText(strLVWORKFLOW_GUID) & "') AND TXT_ON_COMPLETE='0'"
                Else
                    strSQL = "SELECT TXT_COMP_STATE_DEP_ID FROM CONFSYS.WORKFLOW_COMP_STATE_DEP_RULE WHERE TXT_STATE_ID = (Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_NAME= '" & EscapeSqlText(strLVCurrentStateName) & "') And TXT_WORKFLOW_ID = (Select TXT_WORKFLOW_ID From INS.WORKFLOW_TRANSACTION Where TXT_WF_TRANS_ID='" & EscapeSqlText(strLVWORKFLOW_GUID) & "') AND TXT_ON_COMPLETE='1'"
                End If
                dtDependableStates = objDataObject.getSQLDataTable(strSQL)

                For Each drLVDependableState In dtDependableStates.Rows
                    ' Each dependent state id is checked against the snapshot. A missing one is
                    ' inserted with TXT_COMPLETED_THRU_LOGIC '1', a column the direct insert above
                    ' leaves unset.
                    dvStateData.RowFilter = "TXT_COMPLETED_STATE_ID='" & drLVDependableState(0).ToString & "'"
                    If dvStateData.Count = 0 Then
                        strSQL = "INSERT INTO INS.WORKFLOW_COMPLETED_STATE(TXT_WORKFLOW_GUID ,TXT_COMPLETED_STATE_ID,TXT_COMPLETED_THRU_LOGIC,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE) VALUES('" & EscapeSqlText(strLVWORKFLOW_GUID) & "','" & EscapeSqlText(drLVDependableState(0).ToString) & "','1'," & numLVInsertTransID & ",TO_DATE('" & EscapeSqlText(dtLVInsertDate) & "','DD/MM/YYYY HH24:MI:SS'))"
                        objDataObject.ExecuteSQL(strSQL)
                        dvStateData.RowFilter = Nothing
                    End If
                Next
            End If
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Sub

    ' '''<summary>
    ' '''For committee related state change check whether complete or not
    ' '''</summary>
    Public Sub csUpdateWFCompletedStatus(ByVal strLVWORKFLOW_GUID As String, ByVal strCVInitStateIDs As String, Optional ByVal numLVInsertTransID As Decimal = 0)
        Try
            Dim strSQL As String
            Dim drWFtStatus As DataRow
            Dim dtComplitedStates As DataTable
            ' The row count returned by cfGetStateDataTable for these state ids with "All" is the
            ' number of completed states that makes the workflow complete.
            dtComplitedStates = cfGetStateDataTable(strCVInitStateIDs, "All")

            strSQL = "SELECT COUNT(1) FROM INS.WORKFLOW_COMPLETED_STATE WHERE TXT_WORKFLOW_GUID='" & EscapeSqlText(strLVWORKFLOW_GUID) & "'"
            drWFtStatus = objDataObject.getSQLDataRow(strSQL)

            If IsNothing(drWFtStatus) = False Then
                ' Compared as text and only for equality. For example, 5 recorded states against 5
                ' expected sets TXT_WORKFLOW_COMPLETE to '1', while 6 against 5 leaves it
                ' unchanged.
                If drWFtStatus(0).ToString = dtComplitedStates.Rows.Count.ToString Then
                    ' The modify date is sysdate converted to text and back, so it is stored to
                    ' the second.
                    strSQL = "UPDATE INS.WORKFLOW_TRANSACTION SET TXT_WORKFLOW_COMPLETE='1', DAT_MODIFY_DATE=to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am'), NUM_MODIFY_TRANS_ID = " & numLVInsertTransID & "  WHERE TXT_WF_TRANS_ID='" & EscapeSqlText(strLVWORKFLOW_GUID) & "'"
                    objDataObject.ExecuteSQL(strSQL)
                End If
            End If
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Sub
    ' '''<summary>
    ' '''Checks whether a given Workflow is completed
    ' '''</summary>
    Public Function cfIsWorkFlowCompleted(ByVal strLVWORKFLOW_GUID As String) As Boolean
        Try
            Dim strSQL As String
            Dim drIsComplete As DataRow
            strSQL = "SELECT TXT_WORKFLOW_COMPLETE FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WF_TRANS_ID='" & EscapeSqlText(strLVWORKFLOW_GUID) & "'"

            drIsComplete = objDataObject.getSQLDataRow(strSQL)

            If IsNothing(drIsComplete) = False Then
                ' Only the text "1" counts as complete; a null value, any other value, no row or
                ' an exception all give False.
                If drIsComplete(0).ToString = "1" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        Finally
        End Try
    End Function
    Public Function cfGetOtherStateInfo() As DataTable
        Try
            Dim strLVSql As String
            Dim dtLVOtherInfo As DataTable
            ' Matches ALLOW: at the start of the text or right after a semicolon. "A:1;ALLOW:2"
            ' and "ALLOW:2" match, "XALLOW:2" does not. Rows from every workflow are returned.
            strLVSql = "SELECT a.txt_workflow_guid, a.txt_link_id_state, a.txt_other_state_info" & _
                       " FROM ins.workflow_linkid_mapping a" & _
                       " WHERE (a.txt_other_state_info LIKE '%;ALLOW:%' or a.txt_other_state_info LIKE 'ALLOW:%')"


            dtLVOtherInfo = objDataObject.getSQLDataTable(strLVSql)
            If IsNothing(dtLVOtherInfo) = False Then
                Return dtLVOtherInfo
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Function cfGetNotificationStateID(ByVal strStateName As String) As DataTable
        Dim lvStateTable As DataTable = Nothing
        Try

            ' Looks up the state by display name, not by TXT_STATE_NAME. The table has no schema
            ' prefix, so Oracle resolves it in the session's default schema.
            Dim strLvSQL As String = "select t1.TXT_STATE_ID from WORKFLOW_STATE_MASTER t1 where t1.TXT_STATE_DISPLAY_NAME='" & EscapeSqlText(strStateName) & "'"
            lvStateTable = objDataObject.getSQLDataTable(strLvSQL)

            If Not IsNothing(lvStateTable) Then
                Return lvStateTable
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally
        End Try
    End Function
    Public Sub csUpdateWFSequenceNo(ByVal strLVWORKFLOW_GUID As String, Optional ByVal TransId As Decimal = 0)
        Try
            Dim strSQL, strInserClause As String
            Dim drWFStatus, drNewSEQ As DataRow

            ' Counts rows that already have a transaction id and match the argument either as the
            ' workflow GUID or as the transaction id. A new id is assigned only when this is 0, so
            ' repeated calls do not renumber.
            strSQL = "SELECT COUNT(1) FROM INS.WORKFLOW_TRANSACTION WHERE (TXT_WORKFLOW_GUID='" & EscapeSqlText(strLVWORKFLOW_GUID) & "' OR TXT_WF_TRANS_ID='" & EscapeSqlText(strLVWORKFLOW_GUID) & "') AND TXT_WF_TRANS_ID IS NOT NULL"
            drWFStatus = objDataObject.getSQLDataRow(strSQL)
            ' Proceeds only when objDataObject reports no error message for the count query.
            If objDataObject.ErrorMessage = "" AndAlso IsNothing(drWFStatus) = False AndAlso drWFStatus(0).ToString() = "0" Then
                drNewSEQ = objDataObject.getSQLDataRow("SELECT SEQ_WORKFLOW.NEXTVAL FROM DUAL")
                If objDataObject.ErrorMessage = "" AndAlso IsNothing(drNewSEQ) = False Then
                    ' For example, a sequence value of 1523 gives "W1523". Every transaction row
                    ' with this GUID receives that id.
                    strInserClause = "W" + drNewSEQ(0).ToString
                    strSQL = "UPDATE INS.WORKFLOW_TRANSACTION SET TXT_WF_TRANS_ID='" & strInserClause & "', DAT_MODIFY_DATE=to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am'),NUM_MODIFY_TRANS_ID=" & TransId & " WHERE TXT_WORKFLOW_GUID='" & EscapeSqlText(strLVWORKFLOW_GUID) & "'"
                    objDataObject.ExecuteSQL(strSQL)
                End If
            End If
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Sub
    Public Function cfGetWFSeqNo(ByVal strLVWORKFLOW_GUID As String) As String
        Try

            Dim strSQL As String
            Dim drWFStatus As DataRow
            ' Groups by transaction id, so each distinct id forms one row with its count. It
            ' returns the id that csUpdateWFSequenceNo assigned, or "" when no row comes back.
            strSQL = "SELECT COUNT(1),TXT_WF_TRANS_ID FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WORKFLOW_GUID='" & EscapeSqlText(strLVWORKFLOW_GUID) & "' AND TXT_WF_TRANS_ID IS NOT NULL GROUP BY TXT_WF_TRANS_ID"
            drWFStatus = objDataObject.getSQLDataRow(strSQL)

            If IsNothing(drWFStatus) = False Then
                If drWFStatus(0).ToString() <> "0" Then
                    Return drWFStatus(1).ToString()
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function
    Public Function cfIsValidSystemID(ByVal strLVWORKFLOW_ID As String, ByVal strLVUserID As String, ByVal strProcessName As String, ByVal strLOBName As String) As Boolean
        Try
            Dim strQuery As String
            Dim drSysId As DataRow
            Dim boolApprovalParameter As Boolean

            ' A row matches when both its LOB and process ids are '0', or when both equal the
            ' given names. The user-group filter applies only while the approval parameter is off;
            ' the query at the next step drops it.
            strQuery = "SELECT COUNT(1) FROM INS.WORKFLOW_TRANSACTION b WHERE TXT_WF_TRANS_ID='" & EscapeSqlText(strLVWORKFLOW_ID) & "' AND ( (b.TXT_LOB_ID = '0' AND b.txt_ProcessFlow_ID = '0') OR (b.TXT_LOB_ID = '" & EscapeSqlText(strLOBName) & "' AND b.txt_ProcessFlow_ID = '" & EscapeSqlText(strProcessName) & "')) AND USER_GROUP_NAME='" & EscapeSqlText(strLVUserID) & "'"

            boolApprovalParameter = getWorkFlowApprovalParameter()

            If boolApprovalParameter = True Then
                strQuery = "SELECT COUNT(1) FROM INS.WORKFLOW_TRANSACTION b WHERE TXT_WF_TRANS_ID='" & EscapeSqlText(strLVWORKFLOW_ID) & "' AND ( (b.TXT_LOB_ID = '0' AND b.txt_ProcessFlow_ID = '0') OR (b.TXT_LOB_ID = '" & EscapeSqlText(strLOBName) & "' AND b.txt_ProcessFlow_ID = '" & EscapeSqlText(strProcessName) & "'))"
            End If

            drSysId = objDataObject.getSQLDataRow(strQuery)
            If IsNothing(drSysId) = False Then
                ' Exactly one matching row is valid; two or more give False, just like none.
                If drSysId(0).ToString = "1" Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function
    ' ''Update notification Status
    Public Sub csUpdateNotificationStatus(ByVal strLVWORKFLOW_ID As String, ByVal strLVUserID As String, Optional ByVal numLVInsertTransID As Decimal = 0)
        Try
            Dim strQuery As String
            Dim drNotification As DataRow
            ' The user's group comes from a scalar subquery. If the user belongs to several
            ' groups, Oracle raises an error, which the Catch rethrows.
            strQuery = "SELECT COUNT(1) FROM INS.WORKFLOW_NOTIFICATION_TRANS WHERE TXT_WORKFLOW_GUID='" & EscapeSqlText(strLVWORKFLOW_ID) & "' AND TXT_NOTIFI_STATUS='PENDING' AND TXT_NOTIF_TO_GRP=(SELECT GRPID FROM CONFSYS.CNFGTR_GRP_USER WHERE USERID='" & EscapeSqlText(strLVUserID) & "')"
            drNotification = objDataObject.getSQLDataRow(strQuery)
            If IsNothing(drNotification) = False AndAlso drNotification(0) > 0 Then
                ' The PENDING count only gates the update. Once it runs, every notification to
                ' that group for this workflow is set to DONE, whatever its status.
                strQuery = "UPDATE INS.WORKFLOW_NOTIFICATION_TRANS SET TXT_NOTIFI_STATUS='DONE', NUM_MODIFY_TRANS_ID=" & numLVInsertTransID & ", DAT_MODIFY_DATE=to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am') WHERE TXT_WORKFLOW_GUID='" & EscapeSqlText(strLVWORKFLOW_ID) & "' AND TXT_NOTIF_TO_GRP=(SELECT GRPID FROM CONFSYS.CNFGTR_GRP_USER WHERE USERID='" & EscapeSqlText(strLVUserID) & "')"
                objDataObject.ExecuteSQL(strQuery)
            End If
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Sub

    ' Doubles single quotes so that a value can be placed inside an SQL string literal
    Private Function EscapeSqlText(ByVal strValue As String) As String
        ' Nothing is returned unchanged, so concatenating it into SQL adds no characters.
        ' Otherwise each quote is doubled; for example, a'b becomes a''b, which Oracle reads back
        ' as a'b inside a literal.
        If IsNothing(strValue) = True Then
            Return strValue
        End If
        Return strValue.Replace("'", "''")
    End Function

End Class
