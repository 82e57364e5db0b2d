' Reads and writes workflow state configuration and per-instance workflow records in Oracle
' through the class's shared objDataObject, building each SQL statement as text with single quotes
' doubled by EscapeQuotes. Lookups return a DataTable, a DataRow value or Nothing. Most writes
' report 1 for success and 0 or False for failure, passing the reason back in a ByRef string. The
' two Subs and cfIsApprovalRejected rethrow instead. Rule rows stored by
' cfInsertCompDependentState with TXT_ON_COMPLETE 1 or 0 are the ones cfUpdateRepeatState later
' selects for REPEAT or COMPLETED.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OracleClient
Imports System.Math
Imports LoggingUtility.LogClass
Imports DBUtility.DataObjectClass
Imports System.Configuration

Imports Accelerators.translatorLib

Partial Public Class DataAccessClass

#Region "cfUpdateRepeatState"
    'Update repeat flag in workflow state transition details
    Public Sub cfUpdateRepeatState(ByVal strLVWorkflowID As String, ByVal strLVCurrentStateName As String, ByVal strLVRepComp As String, ByVal numLVModifyTransID As Decimal, ByVal dtLVModifyDate As String)
        ' An empty query means neither flag value matched, and the check before execution then
        ' skips the database call entirely.
        Dim strLVQuery As String = ""
        Try
            '' Update state to repeated or completed
            If strLVRepComp.ToUpper = "REPEAT" Then
                ' For REPEAT, the repeat flag is set to '0' on this instance's visited-state rows
                ' whose state is listed as a dependent of the current state in rules with
                ' TXT_ON_COMPLETE=1. The same ID is matched against TXT_WORKFLOW_GUID in the outer
                ' filter and against TXT_WF_TRANS_ID when resolving the workflow. The date text
                ' must follow DD/MM/YYYY HH24:MI:SS.
                strLVQuery = "UPDATE INS.WORKFLOW_STATE_TRANSITION_DTLS SET TXT_IS_REPETE_STATE='" & "0" & "',NUM_MODIFY_TRANS_ID=" & numLVModifyTransID & " , DAT_MODIFY_DATE=TO_DATE('" & EscapeQuotes(dtLVModifyDate) & "','DD/MM/YYYY HH24:MI:SS')" _
                            & " WHERE TXT_WORKFLOW_GUID='" & EscapeQuotes(strLVWorkflowID) & "'" _
                            & " AND TXT_VISITED_STATE_ID IN" _
                            & " (Select TXT_COMP_STATE_DEP_ID From CONFSYS.WORKFLOW_COMP_STATE_DEP_RULE" _
                            & " Where TXT_ON_COMPLETE=" _
                            & "1 and TXT_STATE_ID=" _
                            & "(SELECT TXT_STATE_ID FROM WORKFLOW_STATE_MASTER" _
                            & " WHERE TXT_STATE_NAME='" & EscapeQuotes(strLVCurrentStateName) & "')" _
                            & " and TXT_WORKFLOW_ID=" _
                            & "(SELECT TXT_WORKFLOW_ID FROM INS.WORKFLOW_TRANSACTION" _
                         & " WHERE TXT_WF_TRANS_ID='" & EscapeQuotes(strLVWorkflowID) & "'" _
                         & ")" _
                          & ")"

            ElseIf strLVRepComp.ToUpper = "COMPLETED" Then
                ' COMPLETED writes the same values as REPEAT; only the rule set differs, taking
                ' dependents from rules with TXT_ON_COMPLETE=0. Both scalar subqueries must yield
                ' a single row, or the database rejects the statement.
                strLVQuery = "UPDATE INS.WORKFLOW_STATE_TRANSITION_DTLS SET TXT_IS_REPETE_STATE='" & "0" & "',NUM_MODIFY_TRANS_ID=" & numLVModifyTransID & " , DAT_MODIFY_DATE=TO_DATE('" & EscapeQuotes(dtLVModifyDate) & "','DD/MM/YYYY HH24:MI:SS')" _
                            & " WHERE TXT_WORKFLOW_GUID='" & EscapeQuotes(strLVWorkflowID) & "'" _
                             & " AND TXT_VISITED_STATE_ID IN" _
                            & " (Select TXT_COMP_STATE_DEP_ID From CONFSYS.WORKFLOW_COMP_STATE_DEP_RULE" _
                            & " Where TXT_ON_COMPLETE=" _
                            & "0 and TXT_STATE_ID=" _
                            & "(SELECT TXT_STATE_ID FROM WORKFLOW_STATE_MASTER" _
                            & " WHERE TXT_STATE_NAME='" & EscapeQuotes(strLVCurrentStateName) & "')" _
                            & " and TXT_WORKFLOW_ID=" _
                            & "(SELECT TXT_WORKFLOW_ID FROM INS.WORKFLOW_TRANSACTION" _
                         & " WHERE TXT_WF_TRANS_ID='" & EscapeQuotes(strLVWorkflowID) & "'" _
                         & ")" _
                          & ")"
            End If

            If strLVQuery <> "" Then
                objDataObject.ExecuteSQL(strLVQuery)
            End If

        Catch ex As Exception
            ' Exceptions thrown by the query building or by ExecuteSQL propagate to the caller.
            Throw (ex)
        Finally
        End Try
    End Sub
#End Region

#Region "cfGetAllStateDataTable"
    ' Fetch all the state from master state table
    Public Function cfGetAllStateDataTable() As DataTable
        Try
            Dim objLVDataTable As DataTable
            ' States without a display name are left out, so every state returned here can be
            ' shown to a user.
            Dim strLVQuery As String = "select * from CONFSYS.WORKFLOW_STATE_MASTER where TXT_STATE_DISPLAY_NAME is not null order by TXT_STATE_ID"
            objLVDataTable = objDataObject.getSQLDataTable(strLVQuery)
            If Not IsNothing(objLVDataTable) Then
                Return objLVDataTable
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' Any failure becomes Nothing, so callers test the result for Nothing rather than
            ' catching.
            Return Nothing
        Finally

        End Try
    End Function
#End Region

#Region "cfGetThruProdConfigPageID"
    'Get page param id configured for product configurator, otherwise return max param id +1
    Public Function cfGetThruProdConfigPageID() As String
        ' In this String function, Return 0 converts to "0", the same as this starting value.
        ' Generated IDs start at 1, so "0" marks failure on every error path.
        Dim strLVPageParamID As String = "0"
        Try
            Dim strLVQuery As String = "select TXT_PAGE_PARAM_ID from confsys.WORKFLOW_STATE_PAGE_MAP t1 inner join confsys.WORKFLOW_STATE_MASTER t2 on t1.TXT_STATE_ID = t2.TXT_STATE_ID where t2.TXT_THRU_PROD_CONFIG = 1"
            '' Get the page param id from the db
            Dim objLVDataRow As DataRow
            ' The join finds a page already linked to a state whose TXT_THRU_PROD_CONFIG is 1.
            ' Such a link is made by cfUpdateState.
            objLVDataRow = objDataObject.getSQLDataRow(strLVQuery)
            If Not objLVDataRow Is Nothing Then
                ' The column value is converted to String by late binding.
                strLVPageParamID = objLVDataRow("TXT_PAGE_PARAM_ID")
            Else
                ' No flagged state has a page yet, so the next ID is the highest numeric ID plus
                ' one, e.g. existing 7 and 12 give 13. With an empty table the first ID is 1.
                strLVQuery = "select nvl(max(To_Number(TXT_PAGE_PARAM_ID)), 0) + 1 NEW_PAGE_PARAM_ID from CONFSYS.WORKFLOW_PAGE_PARAM_MAP"
                ' The row is indexed directly, so a Nothing result throws, and the Catch turns
                ' that into "0".
                strLVPageParamID = objDataObject.getSQLDataRow(strLVQuery)("NEW_PAGE_PARAM_ID")

                ' The read can report failure through ErrorMessage instead of throwing, so the
                ' message is checked before the new ID is used.
                If objDataObject.ErrorMessage <> "" Then
                    Return 0
                End If

                ' The new ID is registered against a fixed page name. Until cfUpdateState links a
                ' flagged state to it, each call takes this branch again and registers another ID.
                ' The ID is numeric text from the query above, so it is inserted without escaping.
                strLVQuery = "insert into CONFSYS.WORKFLOW_PAGE_PARAM_MAP(TXT_PAGE_PARAM_ID,TXT_PAGE_NAME) values('" & strLVPageParamID & "','CnfgtrMenu/CnfgtrMenuPages/UWProductMenuPage')"

                objDataObject.ExecuteSQL(strLVQuery)
                If objDataObject.ErrorMessage <> "" Then
                    Return 0
                End If

            End If
            ' This is either the existing linked ID or the one just registered.
            Return strLVPageParamID

        Catch ex As Exception
            Return 0
        Finally
        End Try
    End Function
#End Region


#Region "cfUpdateState"
    'Update state search name and page mapping
    Public Function cfUpdateState(ByVal strLVPageParamID As String, ByVal strLVStateID As String, ByVal strLVSearchName As String, ByVal intLVThruProdConfig As Integer, ByRef objLVDataObject As DataObjectClass, ByVal numLVModifyTransID As Decimal, ByVal dtLVModifyDate As String, ByRef strLVErrMsg As String) As Integer
        ' The Integer result is 1 on success. Return False converts to 0. All three statements run
        ' on the caller's data object, and no transaction is started here, so the caller decides
        ' whether to commit or roll back them together with its other work.
        Try
            Dim strLVQuery As String
            ' The Integer flag is written as quoted text ('1' or '0'), the same form the lookup in
            ' cfGetThruProdConfigPageID compares against.
            strLVQuery = "update CONFSYS.WORKFLOW_STATE_MASTER set TXT_STATE_SEARCH_NAME = '" & EscapeQuotes(strLVSearchName) & "',TXT_THRU_PROD_CONFIG='" & intLVThruProdConfig & "',NUM_MODIFY_TRANS_ID=" & numLVModifyTransID & " , DAT_MODIFY_DATE=TO_DATE('" & EscapeQuotes(dtLVModifyDate) & "','DD/MM/YYYY HH24:MI:SS')" _
                         & " where TXT_STATE_ID = '" & EscapeQuotes(strLVStateID) & "'"
            objLVDataObject.ExecuteSQL(strLVQuery)
            If objLVDataObject.ErrorMessage <> "" Then
                strLVErrMsg = objLVDataObject.ErrorMessage
                Return False
            End If

            ' Only the link between this state and this page ID is removed. Re-inserting it below
            ' when the flag is 1 leaves exactly one link. A flag of 0 leaves the state unlinked.
            strLVQuery = "delete CONFSYS.WORKFLOW_STATE_PAGE_MAP where TXT_STATE_ID='" & EscapeQuotes(strLVStateID) & "' and TXT_PAGE_PARAM_ID ='" & EscapeQuotes(strLVPageParamID) & "'"
            objLVDataObject.ExecuteSQL(strLVQuery)
            If objLVDataObject.ErrorMessage <> "" Then
                strLVErrMsg = objLVDataObject.ErrorMessage
                Return False
            End If

            If intLVThruProdConfig = 1 Then
                strLVQuery = "insert into CONFSYS.WORKFLOW_STATE_PAGE_MAP(TXT_STATE_ID,TXT_PAGE_PARAM_ID) values('" & EscapeQuotes(strLVStateID) & "','" & EscapeQuotes(strLVPageParamID) & "')"
                objLVDataObject.ExecuteSQL(strLVQuery)
            End If

            ' This check also runs when no insert was made, because ErrorMessage was already
            ' confirmed empty after the delete.
            If objLVDataObject.ErrorMessage <> "" Then
                strLVErrMsg = objLVDataObject.ErrorMessage
                Return False
            End If

            Return 1
        Catch ex As Exception
            ' The exception text reaches the caller through the ByRef message, and the function
            ' returns 0.
            strLVErrMsg = ex.Message
            Return False
        Finally
        End Try
    End Function
#End Region

#Region "cfGetAppRejDependentStateDataTable"
    ' Fetch the dependent app rej state from peer table based on workflow and last updated record
    Public Function cfGetAppRejDependentStateDataTable(ByVal strLVWorkflowID As String, ByVal strLVStateID As String) As DataTable
        Try
            Dim objLVDataTable As DataTable
            ' The join drops dependents whose target state has no display name. The rows are
            ' limited to the given state within the given workflow.
            Dim strLVQuery As String = "select t1.TXT_STATE_ID,t1.TXT_APP_REJ_STAT_DEP_ID from CONFSYS.WORKFLOW_APP_REJ_STAT_DEP_RULE t1 inner join CONFSYS.WORKFLOW_STATE_MASTER t2 on t1.TXT_APP_REJ_STAT_DEP_ID = t2.TXT_STATE_ID where t2.TXT_STATE_DISPLAY_NAME is not null and t1.TXT_STATE_ID = '" & EscapeQuotes(strLVStateID) & "' and t1.TXT_WORKFLOW_ID = '" & EscapeQuotes(strLVWorkflowID) & "'"
            objLVDataTable = objDataObject.getSQLDataTable(strLVQuery)
            If Not IsNothing(objLVDataTable) Then
                Return objLVDataTable
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' Errors are swallowed and Nothing is returned, the same as when the data object
            ' yields no table.
            Return Nothing
        Finally

        End Try
    End Function
#End Region

#Region "cfInsertAppRejDependentState"
    ' Insert the app rej dependency in the peer table based on workflow
    Public Function cfInsertAppRejDependentState(ByVal strLVWorkflowID As String, ByVal strLVStateID As String, ByVal strLVDependentStateID As String, ByVal numLVInsertTransID As Decimal, ByVal dtLVInsertDate As String, ByRef strLVErrMsg As String) As Integer
        Try
            ' The transaction is opened on the shared objDataObject. Every exit path below either
            ' commits or rolls it back, so no transaction stays open after the call.
            objDataObject.BeginTransaction()
            ' No existing-row check is made, so whether a repeated pair is rejected depends only
            ' on the table's constraints.
            Dim strLVQuery As String = "insert into CONFSYS.WORKFLOW_APP_REJ_STAT_DEP_RULE(TXT_STATE_ID,TXT_APP_REJ_STAT_DEP_ID,TXT_WORKFLOW_ID,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE) values('" & EscapeQuotes(strLVStateID) & "','" & EscapeQuotes(strLVDependentStateID) & "','" & EscapeQuotes(strLVWorkflowID) & "'," & numLVInsertTransID & ",TO_DATE('" & EscapeQuotes(dtLVInsertDate) & "','DD/MM/YYYY HH24:MI:SS'))"
            objDataObject.ExecuteSQL(strLVQuery)
            If objDataObject.ErrorMessage <> "" Then
                ' Rollback happens before the message is copied. The message is read from the data
                ' object after the rollback.
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            objDataObject.CommitTransaction()
            Return 1
        Catch ex As Exception
            ' Exceptions also roll back, so a partly run insert is not committed.
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            Return 0
        Finally
        End Try
    End Function
#End Region

#Region "cfDeleteAppRejDependentState"
    ' Delete the app rej dependency from the peer table based on workflow
    Public Function cfDeleteAppRejDependentState(ByVal strLVWorkflowID As String, ByVal strLVStateID As String, ByVal strLVDependentStateID As String, ByRef strLVErrMsg As String) As Integer
        Try

            objDataObject.BeginTransaction()
            ' The delete matches on all three keys, so the same pair under another workflow is
            ' untouched.
            Dim strLVQuery As String = "delete CONFSYS.WORKFLOW_APP_REJ_STAT_DEP_RULE where TXT_STATE_ID ='" & EscapeQuotes(strLVStateID) & "' and TXT_APP_REJ_STAT_DEP_ID = '" & EscapeQuotes(strLVDependentStateID) & "' and TXT_WORKFLOW_ID = '" & EscapeQuotes(strLVWorkflowID) & "'"
            objDataObject.ExecuteSQL(strLVQuery)
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            objDataObject.CommitTransaction()
            Return 1
        Catch ex As Exception
            ' On an exception the transaction is rolled back and 0 is returned with the exception
            ' text.
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            Return 0
        Finally
        End Try
    End Function
#End Region

#Region "cfGetCompDependentStateDataTable"
    ' Fetch the dependent Comp state from peer table based on workflow and last updated record
    Public Function cfGetCompDependentStateDataTable(ByVal strLVWorkflowID As String, ByVal strLVStateID As String) As DataTable
        Try
            Dim objLVDataTable As DataTable
            ' TXT_ON_COMPLETE is returned so a caller can tell rules applied on REPEAT (1) from
            ' those applied on COMPLETED (0) by cfUpdateRepeatState.
            Dim strLVQuery As String = "select t1.TXT_STATE_ID,t1.TXT_COMP_STATE_DEP_ID,t1.TXT_ON_COMPLETE from CONFSYS.WORKFLOW_COMP_STATE_DEP_RULE t1 inner join CONFSYS.WORKFLOW_STATE_MASTER t2 on t1.TXT_COMP_STATE_DEP_ID = t2.TXT_STATE_ID where t2.TXT_STATE_DISPLAY_NAME is not null and t1.TXT_STATE_ID = '" & EscapeQuotes(strLVStateID) & "' and t1.TXT_WORKFLOW_ID = '" & EscapeQuotes(strLVWorkflowID) & "'"
            objLVDataTable = objDataObject.getSQLDataTable(strLVQuery)
            If Not IsNothing(objLVDataTable) Then
                Return objLVDataTable
            Else
                Return Nothing
            End If

        Catch ex As Exception
            Return Nothing
        Finally

        End Try
    End Function
#End Region

#Region "cfInsertCompDependentState"
    ' Insert the comp dependency in the peer table based on workflow
    Public Function cfInsertCompDependentState(ByVal strLVWorkflowID As String, ByVal strLVStateID As String, ByVal strLVDependentStateID As String, ByVal boolLVIsRepeat As Boolean, ByVal numLVInsertTransID As Decimal, ByVal dtLVInsertDate As String, ByRef strLVErrMsg As String) As Integer
        Try
            objDataObject.BeginTransaction()
            Dim strLVQuery As String
            ' True stores '1', which cfUpdateRepeatState selects for REPEAT. False stores '0',
            ' selected for COMPLETED.
            If boolLVIsRepeat = True Then
                strLVQuery = "insert into CONFSYS.WORKFLOW_COMP_STATE_DEP_RULE(TXT_STATE_ID,TXT_COMP_STATE_DEP_ID,TXT_WORKFLOW_ID,TXT_ON_COMPLETE,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE) values('" & EscapeQuotes(strLVStateID) & "','" & EscapeQuotes(strLVDependentStateID) & "','" & EscapeQuotes(strLVWorkflowID) & "','" & "1" & "'," & numLVInsertTransID & ",TO_DATE('" & EscapeQuotes(dtLVInsertDate) & "','DD/MM/YYYY HH24:MI:SS'))"
            Else
                strLVQuery = "insert into CONFSYS.WORKFLOW_COMP_STATE_DEP_RULE(TXT_STATE_ID,TXT_COMP_STATE_DEP_ID,TXT_WORKFLOW_ID,TXT_ON_COMPLETE,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE) values('" & EscapeQuotes(strLVStateID) & "','" & EscapeQuotes(strLVDependentStateID) & "','" & EscapeQuotes(strLVWorkflowID) & "','" & "0" & "'," & numLVInsertTransID & ",TO_DATE('" & EscapeQuotes(dtLVInsertDate) & "','DD/MM/YYYY HH24:MI:SS'))"
            End If
            ' One statement runs inside the transaction. The commit below happens only when
            ' ExecuteSQL leaves ErrorMessage empty.
            objDataObject.ExecuteSQL(strLVQuery)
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
#End Region

#Region "cfDeleteCompDependentState"
    ' Delete the comp dependency from the peer table based on workflow
    Public Function cfDeleteCompDependentState(ByVal strLVWorkflowID As String, ByVal strLVStateID As String, ByVal strLVDependentStateID As String, ByRef strLVErrMsg As String) As Integer
        Try

            objDataObject.BeginTransaction()
            ' The delete is limited to one state, dependent and workflow triple, the same key the
            ' insert wrote.
            Dim strLVQuery As String = "delete CONFSYS.WORKFLOW_COMP_STATE_DEP_RULE where TXT_STATE_ID ='" & EscapeQuotes(strLVStateID) & "' and TXT_COMP_STATE_DEP_ID = '" & EscapeQuotes(strLVDependentStateID) & "' and TXT_WORKFLOW_ID = '" & EscapeQuotes(strLVWorkflowID) & "'"
            objDataObject.ExecuteSQL(strLVQuery)
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            objDataObject.CommitTransaction()
            Return 1
        Catch ex As Exception
            ' A failure rolls back, the message goes out through the ByRef string, and the
            ' function returns 0.
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            Return 0
        Finally
        End Try
    End Function
#End Region

    ''' <summary>
    ''' The input is trimmed and its single quotes are doubled, so " it's " becomes "it''s". A
    ''' Nothing input throws here, unlike EscapeQuotes.
    ''' </summary>
    Public Shared Function ReplaceQuote(ByVal strLVInput As String) As String
        Dim strLVOut As String
        strLVOut = strLVInput.Trim
        strLVOut = strLVOut.Replace("'", "''")
        Return strLVOut
    End Function

    ''' <summary>
    ''' Nothing becomes an empty string, so a missing value is written as ''. No trimming is done.
    ''' For example, "a'b" becomes "a''b", which Oracle reads back as a'b inside a quoted literal.
    ''' </summary>
    Private Shared Function EscapeQuotes(ByVal strLVInput As String) As String
        If strLVInput Is Nothing Then
            Return ""
        End If
        Return strLVInput.Replace("'", "''")
    End Function

    'Map WorkFlow GUID With WorkFlowID in WorkFlowTransaction Table
    Public Sub csMapWF_ID_GUID(ByVal strLVWORKFLOW_GUID As String, ByVal strLVWorkflowName As String, ByVal strLVUserID As String, ByVal strAssemblyVersion As String, ByVal strAssemblyManifestVersion As String, ByVal dtAssemblyDate As String, Optional ByVal strLVPageAction As String = "", Optional ByVal strWorkFlowProcessName As String = "", Optional ByVal strLOBName As String = "", Optional ByVal numLVInsertTransID As Decimal = 0, Optional ByVal strLVGrpName As String = "")
        Try

            Dim dtrLVResult As DataRow
            Dim strLVQuery, strLVQueryCount As String
            ' A 36-character value is matched as TXT_WORKFLOW_GUID, the length of a hyphenated
            ' GUID. Any other length is matched as TXT_WF_TRANS_ID. Either way, the count only
            ' covers rows of the workflow with this name.
            If strLVWORKFLOW_GUID.Length = 36 Then
                strLVQueryCount = "SELECT COUNT(1) FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WORKFLOW_GUID='" & EscapeQuotes(strLVWORKFLOW_GUID) & "' AND TXT_WORKFLOW_ID=(Select TXT_WORKFLOW_ID From CONFSYS.WORKFLOW_MASTER Where TXT_WORKFLOW_NAME='" & EscapeQuotes(strLVWorkflowName) & "')"
            Else
                strLVQueryCount = "SELECT COUNT(1) FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WF_TRANS_ID='" & EscapeQuotes(strLVWORKFLOW_GUID) & "' AND TXT_WORKFLOW_ID=(Select TXT_WORKFLOW_ID From CONFSYS.WORKFLOW_MASTER Where TXT_WORKFLOW_NAME='" & EscapeQuotes(strLVWorkflowName) & "')"
            End If
            dtrLVResult = objDataObject.getSQLDataRow(strLVQueryCount)
            ' The count is compared through late binding. A Nothing row throws here and is
            ' rethrown by the Catch.
            If dtrLVResult(0) > 0 Then
                ' The update matches on TXT_WORKFLOW_GUID alone. The assembly date text uses a
                ' 12-hour format with AM/PM, not the 24-hour format used by the other methods.
                ' numLVInsertTransID is written as the modify transaction ID.
                strLVQuery = " UPDATE INS.WORKFLOW_TRANSACTION SET TXT_PAGE_ACTION='" & EscapeQuotes(strLVPageAction) & "',TXT_ASSEMBLY_VERSION='" & EscapeQuotes(strAssemblyVersion) & "',TXT_ASSEMBLY_MANIFEST_VERSION='" & EscapeQuotes(strAssemblyManifestVersion) & "',DAT_ASSEMBLY_DATETIME=TO_DATE('" & EscapeQuotes(dtAssemblyDate) & "','DD/MM/YYYY HH:MI:SS AM'), DAT_MODIFY_DATE=to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am'), NUM_MODIFY_TRANS_ID=" & numLVInsertTransID & " WHERE TXT_WORKFLOW_GUID = '" & EscapeQuotes(strLVWORKFLOW_GUID) & "'"
                objDataObject.ExecuteSQL(strLVQuery)
                Dim strLVUpdateQuery, strLVUpdateQueryCount As String
                Dim dtrUpdateResult As DataRow
                ' This counts rows sharing the TXT_WF_TRANS_ID of the GUID's row. A null
                ' TXT_WF_TRANS_ID matches nothing and gives 0, and in that case the insert
                ' transaction ID is filled in below.
                strLVUpdateQueryCount = "SELECT COUNT(1) FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WF_TRANS_ID=(select TXT_WF_TRANS_ID from INS.WORKFLOW_TRANSACTION where TXT_WORKFLOW_GUID='" & EscapeQuotes(strLVWORKFLOW_GUID) & "')"
                dtrUpdateResult = objDataObject.getSQLDataRow(strLVUpdateQueryCount)
                If dtrUpdateResult(0) = 0 Then
                    strLVUpdateQuery = "UPDATE INS.WORKFLOW_TRANSACTION SET NUM_INSERT_TRANS_ID=" & numLVInsertTransID & " WHERE TXT_WORKFLOW_GUID='" & EscapeQuotes(strLVWORKFLOW_GUID) & "'"
                    objDataObject.ExecuteSQL(strLVUpdateQuery)
                End If
                ' The update path returns here, so the shared ExecuteSQL after the If runs only
                ' for the insert.
                Return
            Else
                ' The workflow ID is looked up by name inside the insert. The page action is not
                ' stored on insert, and USER_GROUP_NAME takes the optional group name, which is ''
                ' when omitted.
                strLVQuery = " INSERT INTO INS.WORKFLOW_TRANSACTION(TXT_WORKFLOW_ID,TXT_WORKFLOW_GUID,TXT_USER_ID,TXT_ASSEMBLY_VERSION,TXT_ASSEMBLY_MANIFEST_VERSION,DAT_ASSEMBLY_DATETIME,DAT_INSERT_DATE,TXT_PROCESSFLOW_ID,TXT_LOB_ID,NUM_INSERT_TRANS_ID,USER_GROUP_NAME)  VALUES((Select TXT_WORKFLOW_ID From CONFSYS.WORKFLOW_MASTER Where TXT_WORKFLOW_NAME='" & EscapeQuotes(strLVWorkflowName) & "'),'" & EscapeQuotes(strLVWORKFLOW_GUID) & "','" & EscapeQuotes(strLVUserID) & "','" & EscapeQuotes(strAssemblyVersion) & "','" & EscapeQuotes(strAssemblyManifestVersion) & "',TO_DATE('" & EscapeQuotes(dtAssemblyDate) & "','DD/MM/YYYY HH:MI:SS AM'),to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am'),'" & EscapeQuotes(strWorkFlowProcessName) & "','" & EscapeQuotes(strLOBName) & "'," & numLVInsertTransID & ",'" & EscapeQuotes(strLVGrpName) & "')"
            End If
            objDataObject.ExecuteSQL(strLVQuery)
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Sub
    Public Function cfIsApprovalRejected(ByVal strLVWorkflowGUID As String) As Boolean
        Dim strISCHECKFLAG As String = "YES"
        Dim strISPROC As String = "NO"
        Try
            ' A missing or empty setting falls back to its default. The later comparisons are
            ' case-sensitive, so a value such as "yes" counts as neither YES nor NO.
            strISCHECKFLAG = ConfigurationSettings.AppSettings("ISCHECKFLAG")
            If (String.IsNullOrEmpty(strISCHECKFLAG)) Then
                strISCHECKFLAG = "YES"
            End If
            strISPROC = ConfigurationSettings.AppSettings("ISPROC")
            If (String.IsNullOrEmpty(strISPROC)) Then
                strISPROC = "NO"
            End If
            Dim strLVQuery As String
            If strISPROC = "YES" Then 'Execute Stored Procedure
                Dim arlResult As New ArrayList
                Dim arrOracleParameter As OracleParameter()
                Try
                    ' ReDim with upper bound 1 gives two elements: the GUID input at index 0 and
                    ' the output flag at index 1.
                    ReDim arrOracleParameter(1)

                    arrOracleParameter(0) = New OracleParameter("TXT_WORKFLOW_GUID", OracleType.VarChar, 50)
                    arrOracleParameter(1) = New OracleParameter("TXT_IS_APPR_REJ", OracleType.VarChar, 10)

                    arrOracleParameter(0).Value = (strLVWorkflowGUID)
                    arrOracleParameter(1).Direction = ParameterDirection.Output
                    arlResult = objDataObject.getProcArrayList("INS.WORKFLOW_GET_URL_FOR_STATE", arrOracleParameter)
                    ' The first result element is converted to Boolean by late binding. If the
                    ' call fails, or the value can't be converted, the inner Catch swallows the
                    ' error and the SQL queries below decide instead.
                    Return arlResult(0)
                Catch ex As Exception
                    'Do nothing
                Finally

                End Try
            End If

            ' With ISCHECKFLAG=NO, a request with status 'R' for this GUID is enough. Otherwise,
            ' the request must also join to an active ('A') transaction through TRANS_ID=TRANS_NO.
            If strISCHECKFLAG = "NO" Then
                strLVQuery = "SELECT REQUESTID FROM CNFGTR_REQUEST WHERE REQUEST_STATUS = 'R' AND TXT_WORKFLOW_APPR_GUID = '" & EscapeQuotes(strLVWorkflowGUID) & "'"
            Else
                strLVQuery = "SELECT B.REQUESTID FROM CNFGTR_D_ALL_TRANSACTIONS A INNER JOIN CNFGTR_REQUEST B ON A.TRANS_ID = B.TRANS_NO WHERE B.TXT_WORKFLOW_APPR_GUID = '" & EscapeQuotes(strLVWorkflowGUID) & "' AND A.ACTIVE_FLAG = 'A' AND B.REQUEST_STATUS = 'R'"
            End If
            Dim objLVDataRow As DataRow
            objLVDataRow = objDataObject.getSQLDataRow(strLVQuery)
            ' The result is True only when a row comes back and its REQUESTID is not null. No row
            ' or a null ID gives False.
            If Not IsNothing(objLVDataRow) Then
                If Not IsDBNull(objLVDataRow(0)) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            ' Errors from the configuration reads or the query path are rethrown. Errors from the
            ' stored-procedure path were already absorbed above.
            Throw ex
        Finally

        End Try
    End Function

End Class
