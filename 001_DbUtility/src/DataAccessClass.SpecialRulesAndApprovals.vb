Imports System.Data
Imports ADODB

Imports System.Web
Imports System.Text.RegularExpressions
Imports System.Data.Common
Imports System.Data.OracleClient
Imports LoggingUtility.Logger



Partial Public Class DataAccessClass


    ''' <summary>
    ''' Removes rule rows in four dependency tables whose state no longer qualifies. A state
    ''' qualifies only if its name is in the supplied list and its display name is not null. Each
    ''' table is cleaned twice: once by the owning state column and once by the dependent state
    ''' column. For example, if S1 and S2 are kept, a row from S1 to S3 survives the first delete
    ''' but is removed by the second. Returns 1 on success; returns 0 with strLVErrMsg set on a list
    ''' or SQL error. Unexpected exceptions are rethrown after any rollback this method owns.
    ''' </summary>
    Public Function cfDeleteNotReferencedStatesFromDependentTable(ByVal strLVWorkflowID As String, ByVal strLVStateIDs As String, ByRef strLVErrMsg As String, Optional ByVal strLVWorkflowName As String = "") As Int32
        Try
            Dim strSQLStr As String
            Dim drLVRow As DataRow

            Try
                ' The converted list is placed directly inside the IN parentheses of every
                ' statement below, so it must be a complete SQL list. An ArgumentException from
                ' the conversion ends the call with 0 before any transaction is opened.
                strLVStateIDs = BuildQuotedInList(strLVStateIDs)
            Catch exList As ArgumentException
                strLVErrMsg = exList.Message
                Return 0
            End Try

            ''18th Aug 08
            If Not IsWorkFlowTransaction Then
                objDataObject.BeginTransaction()
            End If

            'If workflowname is not live then get workflowid.

            If Not strLVWorkflowName = "" Then
                ' A workflow name, when given, overrides the ID argument. If no workflow has that
                ' name, the ID passed in is used unchanged.
                strSQLStr = "select TXT_WORKFLOW_ID from CONFSYS.WORKFLOW_MASTER where TXT_WORKFLOW_NAME = '" & Replace(strLVWorkflowName, "'", "''") & "'"
                drLVRow = objDataObject.getSQLDataRow(strSQLStr)
                If Not drLVRow Is Nothing Then
                    strLVWorkflowID = drLVRow("TXT_WORKFLOW_ID")
                End If
            End If

            ''Standard rule starts
            strSQLStr = "delete from CONFSYS.WORKFLOW_STATE_DEPENDENCY_RULE where TXT_WORKFLOW_ID = '" & strLVWorkflowID & "' and TXT_STATE_ID not in (select TXT_STATE_ID from CONFSYS.WORKFLOW_STATE_MASTER where TXT_STATE_DISPLAY_NAME is not null and TXT_STATE_NAME in (" & strLVStateIDs & "))"
            ' ExecuteSQL reports failure through ErrorMessage rather than by throwing, so it is
            ' checked after every statement. The method stops at the first failure, leaving the
            ' later tables untouched.
            objDataObject.ExecuteSQL(strSQLStr)
            If objDataObject.ErrorMessage <> "" Then
                ''18th Aug 08
                If Not IsWorkFlowTransaction Then
                    objDataObject.RollBackTransaction()
                End If
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If

            'Second delete reason to delete from State_dependency_rule which is deleted from dependent state list
            strSQLStr = "delete from CONFSYS.WORKFLOW_STATE_DEPENDENCY_RULE where TXT_WORKFLOW_ID = '" & strLVWorkflowID & "' and TXT_STATE_DEPENDENCY_ID not in (select TXT_STATE_ID from CONFSYS.WORKFLOW_STATE_MASTER where TXT_STATE_DISPLAY_NAME is not null and TXT_STATE_NAME in (" & strLVStateIDs & "))"
            ' A rule is also dropped when the state it depends on is no longer kept, even though
            ' its own state still is.
            objDataObject.ExecuteSQL(strSQLStr)
            If objDataObject.ErrorMessage <> "" Then
                ''18th Aug 08
                If Not IsWorkFlowTransaction Then
                    objDataObject.RollBackTransaction()
                End If
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            ''Standard rule stops

            ''Disable prompt if approved/rejected Starts

            strSQLStr = "delete from CONFSYS.WORKFLOW_APP_REJ_STAT_DEP_RULE where TXT_WORKFLOW_ID = '" & strLVWorkflowID & "' and TXT_STATE_ID not in (select TXT_STATE_ID from CONFSYS.WORKFLOW_STATE_MASTER where TXT_STATE_DISPLAY_NAME is not null and TXT_STATE_NAME in (" & strLVStateIDs & "))"
            ' The approve/reject table follows the same two-pass pattern. Its second pass checks
            ' TXT_APP_REJ_STAT_DEP_ID.
            objDataObject.ExecuteSQL(strSQLStr)
            If objDataObject.ErrorMessage <> "" Then
                ''18th Aug 08
                If Not IsWorkFlowTransaction Then
                    objDataObject.RollBackTransaction()
                End If
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If

            'Second delete reason to delete from State_dependency_rule which is deleted from dependent state list
            strSQLStr = "delete from CONFSYS.WORKFLOW_APP_REJ_STAT_DEP_RULE where TXT_WORKFLOW_ID = '" & strLVWorkflowID & "' and TXT_APP_REJ_STAT_DEP_ID not in (select TXT_STATE_ID from CONFSYS.WORKFLOW_STATE_MASTER where TXT_STATE_DISPLAY_NAME is not null and TXT_STATE_NAME in (" & strLVStateIDs & "))"
            objDataObject.ExecuteSQL(strSQLStr)
            If objDataObject.ErrorMessage <> "" Then
                ''18th Aug 08
                If Not IsWorkFlowTransaction Then
                    objDataObject.RollBackTransaction()
                End If
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            ''Disable prompt if approved/rejected Stops


            'Third delete those who are not deleted by the first and second 
            strSQLStr = "delete from CONFSYS.WORKFLOW_COMP_STATE_DEP_RULE where TXT_WORKFLOW_ID = '" & strLVWorkflowID & "' and TXT_STATE_ID not in (select TXT_STATE_ID from CONFSYS.WORKFLOW_STATE_MASTER where TXT_STATE_DISPLAY_NAME is not null and TXT_STATE_NAME in (" & strLVStateIDs & "))"
            ' The completion table follows the same pattern. Its second pass checks
            ' TXT_COMP_STATE_DEP_ID.
            objDataObject.ExecuteSQL(strSQLStr)
            If objDataObject.ErrorMessage <> "" Then
                ''18th Aug 08
                If Not IsWorkFlowTransaction Then
                    objDataObject.RollBackTransaction()
                End If
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If

            'Second delete reason to delete from State_dependency_rule which is deleted from dependent state list
            strSQLStr = "delete from CONFSYS.WORKFLOW_COMP_STATE_DEP_RULE where TXT_WORKFLOW_ID = '" & strLVWorkflowID & "' and TXT_COMP_STATE_DEP_ID not in (select TXT_STATE_ID from CONFSYS.WORKFLOW_STATE_MASTER where TXT_STATE_DISPLAY_NAME is not null and TXT_STATE_NAME in (" & strLVStateIDs & "))"
            objDataObject.ExecuteSQL(strSQLStr)
            If objDataObject.ErrorMessage <> "" Then
                ''18th Aug 08
                If Not IsWorkFlowTransaction Then
                    objDataObject.RollBackTransaction()
                End If
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            '''''Special Rules Starts
            strSQLStr = "delete from CONFSYS.WORKFLOW_SPECIAL_DEP_RULE where TXT_WORKFLOW_ID = '" & strLVWorkflowID & "' and TXT_STATE_ID not in (select TXT_STATE_ID from CONFSYS.WORKFLOW_STATE_MASTER where TXT_STATE_DISPLAY_NAME is not null and TXT_STATE_NAME in (" & strLVStateIDs & "))"
            ' In the special rule table, the dependent column is TXT_DISBL_STATE_DEP_ID. This is
            ' the same column that the special rule inserts and lookups further down use.
            objDataObject.ExecuteSQL(strSQLStr)
            If objDataObject.ErrorMessage <> "" Then
                ''18th Aug 08
                If Not IsWorkFlowTransaction Then
                    objDataObject.RollBackTransaction()
                End If
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If

            'Second delete reason to delete from State_dependency_rule which is deleted from dependent state list
            strSQLStr = "delete from CONFSYS.WORKFLOW_SPECIAL_DEP_RULE where TXT_WORKFLOW_ID = '" & strLVWorkflowID & "' and TXT_DISBL_STATE_DEP_ID not in (select TXT_STATE_ID from CONFSYS.WORKFLOW_STATE_MASTER where TXT_STATE_DISPLAY_NAME is not null and TXT_STATE_NAME in (" & strLVStateIDs & "))"
            objDataObject.ExecuteSQL(strSQLStr)
            If objDataObject.ErrorMessage <> "" Then
                ''18th Aug 08
                If Not IsWorkFlowTransaction Then
                    objDataObject.RollBackTransaction()
                End If
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            '''''Special Rules Ends


            ''18th Aug 08
            If Not IsWorkFlowTransaction Then
                ' The commit is reached only if all eight deletes succeeded, so with its own
                ' transaction the cleanup is all-or-nothing.
                objDataObject.CommitTransaction()
            End If


            Return 1
        Catch ex As Exception
            ''18th Aug 08
            If Not IsWorkFlowTransaction Then
                objDataObject.RollBackTransaction()
            End If
            Throw ex
        Finally
        End Try
    End Function
    

    ''' <summary>
    ''' Lists the special rules owned by a state in a workflow. Each row is joined to the state it
    ''' disables, and states without a display name are left out. The state ID and display name come
    ''' first, followed by every rule column. Any error yields Nothing, so Nothing cannot be told
    ''' apart from a failed query; a query with no matches can still return an empty table.
    ''' </summary>
    Public Function cfGetSpecialDependentStateDataTable(ByVal strLVWorkflowID As String, ByVal strLVStateID As String) As DataTable
        Try
            Dim dtLVStateInfo As DataTable
            Dim strSQL As String


            strSQL = "select t2.TXT_STATE_ID,t2.TXT_STATE_DISPLAY_NAME,t1.* from CONFSYS.WORKFLOW_SPECIAL_DEP_RULE t1 inner join CONFSYS.WORKFLOW_STATE_MASTER t2 on t1.TXT_DISBL_STATE_DEP_ID = t2.TXT_STATE_ID where t2.TXT_STATE_DISPLAY_NAME is not null and t1.TXT_STATE_ID = '" & strLVStateID & "' and t1.TXT_WORKFLOW_ID = '" & strLVWorkflowID & "'"
            dtLVStateInfo = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(dtLVStateInfo) Then
                Return dtLVStateInfo
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Adds one special rule in a transaction of its own, whatever IsWorkFlowTransaction says.
    ''' Returns 1 on success, or 0 with strLVErrMsg set.
    ''' </summary>
    Public Function cfInsertSpecialDependentState(ByVal strLVWorkflowID As String, ByVal strLVStateID As String, ByVal strLVDependentStateID As String, ByVal boolLVIsRepeat As Boolean, ByVal strLVParamName As String, ByVal strLVOperator As String, ByVal strLVParamValue As String, ByVal strLVDataType As String, ByVal boolLVDisablePermanent As Boolean, ByVal numLVInsertTransID As Decimal, ByVal dtLVInsertDate As String, ByRef strLVErrMsg As String) As Int32
        Try
            Dim strSQLStr As String
            Dim numLVDisablePermanent As Int32
            objDataObject.BeginTransaction()

            ' The permanent-disable flag is stored as the text '1' or '0'.
            ' WORKFLOW_SPCL_DEP_RULE_TRANS uses the same encoding, where '0' rows are the ones
            ' that get cleared.
            If boolLVDisablePermanent Then
                numLVDisablePermanent = 1
            Else
                numLVDisablePermanent = 0
            End If


            ' The two statements differ only in TXT_ON_COMPLETED: '1' when the rule applies on
            ' repeat, '0' otherwise. cfGetSpecialRuleTable filters on this value through
            ' strLVOnRepeat.
            If boolLVIsRepeat Then
                ' The new key comes from the SEQ_WORKFLOW_SPECIAL_DEP_RULE sequence.
                ' dtLVInsertDate must be text in the day/month/year 24-hour format named in the
                ' TO_DATE call, or the insert fails and 0 is returned.
                strSQLStr = "insert into CONFSYS.WORKFLOW_SPECIAL_DEP_RULE(SPECIAL_DEP_RULE_ID,TXT_STATE_ID,TXT_DISBL_STATE_DEP_ID,TXT_WORKFLOW_ID,TXT_ON_COMPLETED,TXT_PARAM_NAME,TXT_OPERATOR,TXT_PARAM_VALUE,TXT_DATATYPE,TXT_DISBL_PERMANENTLY,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE) values(CONFSYS.SEQ_WORKFLOW_SPECIAL_DEP_RULE.nextval,'" & strLVStateID & "','" & strLVDependentStateID & "','" & strLVWorkflowID & "','1','" & Replace(strLVParamName, "'", "''") & "','" & Replace(strLVOperator, "'", "''") & "','" & Replace(strLVParamValue, "'", "''") & "','" & Replace(strLVDataType, "'", "''") & "','" & numLVDisablePermanent & "'," & numLVInsertTransID & ",TO_DATE('" + dtLVInsertDate + "','DD/MM/YYYY HH24:MI:SS'))"
            Else
                strSQLStr = "insert into CONFSYS.WORKFLOW_SPECIAL_DEP_RULE(SPECIAL_DEP_RULE_ID,TXT_STATE_ID,TXT_DISBL_STATE_DEP_ID,TXT_WORKFLOW_ID,TXT_ON_COMPLETED,TXT_PARAM_NAME,TXT_OPERATOR,TXT_PARAM_VALUE,TXT_DATATYPE,TXT_DISBL_PERMANENTLY,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE) values(CONFSYS.SEQ_WORKFLOW_SPECIAL_DEP_RULE.nextval,'" & strLVStateID & "','" & strLVDependentStateID & "','" & strLVWorkflowID & "','0','" & Replace(strLVParamName, "'", "''") & "','" & Replace(strLVOperator, "'", "''") & "','" & Replace(strLVParamValue, "'", "''") & "','" & Replace(strLVDataType, "'", "''") & "','" & numLVDisablePermanent & "'," & numLVInsertTransID & ",TO_DATE('" + dtLVInsertDate + "','DD/MM/YYYY HH24:MI:SS'))"
            End If
            objDataObject.ExecuteSQL(strSQLStr)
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
    ''' Deletes every special rule linking this state to this dependent state in the workflow.
    ''' Several rules with different parameters can share that pair, and all of them are removed.
    ''' Returns 1 even when no row matched.
    ''' </summary>
    Public Function cfDeleteSpecialDependentState(ByVal strLVWorkflowID As String, ByVal strLVStateID As String, ByVal strLVDependentStateID As String, ByRef strLVErrMsg As String) As Int32
        Try
            Dim strSQLStr As String
            objDataObject.BeginTransaction()
            strSQLStr = "delete CONFSYS.WORKFLOW_SPECIAL_DEP_RULE where TXT_STATE_ID ='" & strLVStateID & "' and TXT_DISBL_STATE_DEP_ID = '" & strLVDependentStateID & "' and TXT_WORKFLOW_ID = '" & strLVWorkflowID & "'"
            objDataObject.ExecuteSQL(strSQLStr)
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
    ''' Deletes one special rule by its sequence ID, further limited to the given state and
    ''' workflow. All three values are trimmed before use.
    ''' </summary>
    Public Function cfSpecialDeleteDependentState(ByVal strLVWorkflowID As String, ByVal strLVStateID As String, ByVal ruleID As String, ByRef strLVErrMsg As String) As Int32
        Try
            Dim strSQLStr As String
            Dim AffectedRowsCount As Integer
            objDataObject.BeginTransaction()
            strSQLStr = "delete CONFSYS.WORKFLOW_SPECIAL_DEP_RULE where TXT_STATE_ID ='" + strLVStateID.Trim + "' and SPECIAL_DEP_RULE_ID='" + ruleID.Trim + "' and TXT_WORKFLOW_ID = '" + strLVWorkflowID.Trim + "'"

            AffectedRowsCount = objDataObject.ExecuteSQL(strSQLStr)
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                objDataObject.CommitTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            objDataObject.CommitTransaction()
            ' The result is the row count reported by objDataObject, so 0 means either no match or
            ' a failure. Only strLVErrMsg separates the two cases.
            Return objDataObject.RowsAffected

        Catch ex As Exception
            objDataObject.RollBackTransaction()
            objDataObject.CommitTransaction()
            strLVErrMsg = ex.Message
            Return 0
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns the remarks and group IDs of the in-progress ('I') requests for an approval GUID.
    ''' NVL turns a null forwarded group into 'NA'. Any exception yields Nothing.
    ''' </summary>
    Public Function cfApprovalPendingDetails(ByVal strLVWorkflowGUID As String) As DataTable
        Dim retDT, dtLVRequest As DataTable
        Try
            Dim strSQL As String

            strSQL = "select a.remarks REMARKS,NVL(a.forwardedgprid,'NA') GRPID from cnfgtr_request a where a.txt_workflow_appr_guid='" & Replace(strLVWorkflowGUID, "'", "''") & "' And a.request_status = 'I'"
            dtLVRequest = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(dtLVRequest) Then
                If dtLVRequest.Rows.Count > 0 Then
                    ' Only the first row is inspected. If it names a forwarded group, the direct
                    ' result is returned as is. Otherwise the grouped query below builds the group
                    ' list from all in-progress requests.
                    If dtLVRequest.Rows(0)(1).ToString().Trim() <> "NA" Then
                        Return dtLVRequest
                    End If
                End If
            End If

            ' The query numbers the requests of each remarks value by group ID and chains them
            ' with CONNECT BY from number 1 upward. It then keeps the path of the last number. For
            ' example, groups G1 and G2 give the paths ,G1 and ,G1,G2; the last path is kept and
            ' LTRIM turns it into G1,G2. Because trans_no is part of the DISTINCT, a group that
            ' appears on several transactions is repeated in the list.
            strSQL = "SELECT distinct remarks, LTRIM(MAX(SYS_CONNECT_BY_PATH(grpid,','))  KEEP (DENSE_RANK LAST ORDER BY curr),',') AS grpid FROM " +
                                     " (Select distinct aa.remarks,aa.grpid,aa.trans_no, " +
                                     " ROW_NUMBER() OVER (PARTITION BY aa.remarks ORDER BY aa.grpid) AS curr, " +
                                     " ROW_NUMBER() OVER (PARTITION BY aa.remarks ORDER BY aa.grpid) -1 AS prev  " +
                                     " From (SELECT trans_no, grpid, remarks FROM ins.cnfgtr_request " +
                                     " WHERE request_status = 'I' AND TXT_WORKFLOW_APPR_GUID='" & Replace(strLVWorkflowGUID, "'", "''") & "') " +
                                     " aa) " +
                                     " GROUP BY remarks " +
                                     " CONNECT BY prev = PRIOR curr AND remarks = PRIOR remarks " +
                                     " START WITH curr = 1 "
            retDT = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(retDT) Then
                Return retDT
            Else
                Return Nothing
            End If



        Catch ex As Exception
            Return Nothing
        Finally
        End Try

    End Function
    'Display pending remarks.. in reject screen starts
    Public Function cfApprovalRemarksDetails(ByVal strLVWorkflowGUID As String) As DataTable
        ' If the GUID is Nothing or blank, no query runs and the function ends without an explicit
        ' return, which gives Nothing.
        Try
            If IsNothing(strLVWorkflowGUID) = False Then
                If Not strLVWorkflowGUID.Trim = "" Then
                    ' Counts approved or rejected requests for the GUID whose trans_no equals the
                    ' link ID mapped at the state flagged txt_thru_prod_config = 1. These scalar
                    ' subqueries must each return at most one row. If more match, the database
                    ' raises an error and the Catch returns Nothing.
                    Dim strSqlStr As String = "SELECT count(1) FROM cnfgtr_request WHERE txt_workflow_appr_guid = '" & strLVWorkflowGUID & "' AND trans_no = (SELECT txt_link_id FROM ins.workflow_linkid_mapping WHERE txt_workflow_guid = '" & strLVWorkflowGUID & "' AND txt_link_id_state = (SELECT txt_state_id FROM confsys.workflow_state_master WHERE txt_thru_prod_config = 1)) AND REQUEST_STATUS IN ('A','R')"
                    Dim retVal As DataRow = objDataObject.getSQLDataRow(strSqlStr)
                    If Not IsNothing(retVal) AndAlso retVal(0) > 0 Then 'if count is greater than 0 then get who approved it and its remarks
                        ' For each request row found, returns APPROVED or REJECTED, the group, the
                        ' approval date as DD/MM/YYYY, the approval remarks, the request remarks
                        ' as REASON, and the approving user or 'NA'.
                        strSqlStr = "SELECT distinct case req.REQUEST_STATUS when 'A' then 'APPROVED' when 'R' then 'REJECTED' END STATUS, req.GRPID APPROVED_BY, to_char(app.DATE_OF_APPROVAL,'DD/MM/YYYY') APPROVED_ON, app.REMARKS, req.REMARKS REASON, NVL(req.approveduserid,'NA') APPROVEDUSERID FROM ins.cnfgtr_request req " & _
                                    " INNER JOIN ins.cnfgtr_request_approval app on req.REQUESTID=app.REQUESTID WHERE req.txt_workflow_appr_guid = '" & strLVWorkflowGUID & "' AND req.REQUEST_STATUS IN ('A','R') AND req.trans_no = (SELECT txt_link_id" & _
                                    " FROM ins.workflow_linkid_mapping WHERE txt_workflow_guid = '" & strLVWorkflowGUID & "'" & _
                                    " AND txt_link_id_state=(SELECT txt_state_id" & _
                                    " FROM confsys.workflow_state_master WHERE txt_thru_prod_config = 1))"
                        Dim retDT = objDataObject.getSQLDataTable(strSqlStr)
                        ' A result is returned only when no error was reported and at least one
                        ' row came back; every other path returns Nothing.
                        If objDataObject.ErrorMessage = "" Then
                            If Not IsNothing(retDT) AndAlso retDT.Rows.Count > 0 Then
                                If Not IsNothing(retDT.Rows(0)) Then
                                    Return retDT
                                End If
                            End If
                        End If
                    End If
                    Return Nothing
                End If
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    'Display pending remarks.. in rejectscreen ends


    Public Function cfGetSpecialRuleTable(ByVal strLVWorkFlowName As String, ByVal strLVCurrentState As String, ByVal strLVRuleState As String, Optional ByVal strLVOnRepeat As String = "0") As DataTable
        ' Finds the special rules that make one state disable another in a named workflow. All
        ' three names are resolved to IDs through subqueries. The outer join (+) keeps rules that
        ' have no mapping rows, with null TXT_DEPENDENT_ID2 and TXT_OPERATOR. Errors are rethrown.
        Dim objExpArray As New ArrayList
        Try
            Dim dtLVExpData As DataTable
            Dim strSQL As String
            strSQL = "SELECT  a.SPECIAL_DEP_RULE_ID, b.TXT_DEPENDENT_ID2,b.TXT_OPERATOR,a.TXT_DISBL_PERMANENTLY FROM CONFSYS.WORKFLOW_SPECIAL_DEP_RULE a, CONFSYS.WORKFLOW_SPECIAL_RULE_MAPPING b WHERE a.SPECIAL_DEP_RULE_ID = b.TXT_DEPENDENT_ID1(+) AND "
            ' strLVOnRepeat is matched against the '1'/'0' written by
            ' cfInsertSpecialDependentState. Sorting by rule ID and then mapped ID keeps all
            ' mapping rows of one rule adjacent, in a stable order.
            strSQL = strSQL & " a.TXT_STATE_ID = (Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & strLVCurrentState & "') AND  TXT_DISBL_STATE_DEP_ID = (Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & strLVRuleState & "') AND TXT_WORKFLOW_ID = (Select TXT_WORKFLOW_ID From CONFSYS.WORKFLOW_MASTER Where TXT_WORKFLOW_NAME='" & strLVWorkFlowName & "') AND TXT_ON_COMPLETED ='" & strLVOnRepeat & "' ORDER BY a.SPECIAL_DEP_RULE_ID,b.TXT_DEPENDENT_ID2"
            dtLVExpData = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(dtLVExpData) Then
                Return dtLVExpData
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Fetches the parameter test of one special rule (name, operator, value and data type) by its
    ''' numeric ID. The ID is placed in the SQL without quotes. Errors are rethrown.
    ''' </summary>
    Public Function cfGetSpecialRuleDataRow(ByVal intSpecialRuleID As Integer) As DataRow
        Try
            Dim drLVData As DataRow
            Dim strSQL As String
            strSQL = "SELECT SPECIAL_DEP_RULE_ID,TXT_PARAM_NAME,TXT_OPERATOR,TXT_PARAM_VALUE,TXT_DATATYPE FROM WORKFLOW_SPECIAL_DEP_RULE WHERE SPECIAL_DEP_RULE_ID=" & intSpecialRuleID & ""
            drLVData = objDataObject.getSQLDataRow(strSQL)
            If Not IsNothing(drLVData) Then
                Return drLVData
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' 26092007 starts
    ''' </summary>
    Public Sub csInsertSpecialRuleStateInfo(ByVal strLVWORKFLOW_GUID As String, ByVal strLVCurrentStateName As String, ByVal strLVDisblStateName As String, Optional ByVal strLVDisblPermanently As String = "0", Optional ByVal numLVInsertTransID As Decimal = 0)
        ' Records, for one workflow instance GUID, that a state has disabled another state. Both
        ' state names are resolved to IDs by subquery. It runs inside whatever transaction is
        ' current, and a reported SQL error is turned into an exception.
        Try
            Dim strSQLStr As String
            ' The default flag '0' marks the row as temporary, so csDeleteSpecialRuleStateInfo
            ' removes it later; rows stored with '1' survive that cleanup.
            strSQLStr = "INSERT INTO INS.WORKFLOW_SPCL_DEP_RULE_TRANS (TXT_WORKFLOW_GUID,TXT_STATE_ID,TXT_DISBL_STATE_DEP_ID,TXT_DISBL_PERMANENTLY,NUM_INSERT_TRANS_ID) Values('" & strLVWORKFLOW_GUID & "',(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & strLVCurrentStateName & "'),(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & strLVDisblStateName & "'),'" & strLVDisblPermanently & "'," & numLVInsertTransID & ")"
            objDataObject.ExecuteSQL(strSQLStr)
            If objDataObject.ErrorMessage <> "" Then
                Throw New Exception(objDataObject.ErrorMessage)
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' 26092007 Starts
    ''' </summary>
    Public Function csDeleteSpecialRuleStateInfo(ByVal strLVWorkflowID As String, ByVal strLVCurrentStateName As String) As Boolean

        ' Clears every temporary ('0') disable record of the instance, across all states, because
        ' the filter uses only the GUID and the flag. Returns False when the database reports an
        ' error; exceptions are rethrown.
        Try
            Dim strSQLStr As String
            strSQLStr = "DELETE INS.WORKFLOW_SPCL_DEP_RULE_TRANS WHERE TXT_WORKFLOW_GUID = '" & strLVWorkflowID & "' AND TXT_DISBL_PERMANENTLY='0'"
            objDataObject.ExecuteSQL(strSQLStr)
            If objDataObject.ErrorMessage <> "" Then
                Return False
            Else
                Return True
            End If

        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' 26092007 ends
    ''' </summary>
    Public Function cfGetSpecialRuleTrans(ByVal strLVWork_Guid As String, ByVal strLVCurrentStateName As String, ByVal strLVDisblStateName As String) As DataTable
        ' Checks whether the named state is disabled for this instance. It returns the permanent
        ' flag and the name of the disabling state for each matching row. The filter uses only the
        ' GUID and the disabled state.
        Try
            Dim dtLVExpData As DataTable
            Dim strSQL As String
            strSQL = "SELECT TXT_DISBL_PERMANENTLY,(Select TXT_STATE_NAME From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_ID=a.TXT_STATE_ID) FROM INS.WORKFLOW_SPCL_DEP_RULE_TRANS a WHERE TXT_WORKFLOW_GUID ='" & strLVWork_Guid & "' AND  TXT_DISBL_STATE_DEP_ID = (Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & strLVDisblStateName & "') "
            dtLVExpData = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(dtLVExpData) Then
                ' An empty result is reported as Nothing rather than as an empty table, so callers
                ' only need to test for Nothing.
                If dtLVExpData.Rows.Count > 0 Then
                    Return dtLVExpData
                End If
                Return Nothing
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Throw ex
        End Try

    End Function

    ''' <summary>
    ''' Lists approval conditions joined to the directory master on the directory index. The result
    ''' carries the condition, the directory caption and the index. Any error yields Nothing.
    ''' </summary>
    Public Function cfGetLOBApprCondDataTable() As DataTable
        Try
            Dim dtLVStateInfo As DataTable
            Dim strSQL As String

            strSQL = "select T1.TXT_APPR_COND,T2.DIRCAPTION,T2.DIRINDX from CONFSYS.WORKFLOW_APPR_COND T1,CONFSYS.CNFGTR_DIR_MSTR T2 WHERE T1.TXT_DIR_INDX = T2.DIRINDX"
            dtLVStateInfo = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(dtLVStateInfo) Then
                Return dtLVStateInfo
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
End Class
