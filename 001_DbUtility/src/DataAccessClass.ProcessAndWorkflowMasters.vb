' These DataAccessClass members log workflow rollback errors, read that log back and re-key it,
' and maintain the process, workflow and grouping admin tables; two further checks report approval
' status. Every query goes through the shared objDataObject as SQL text, with user values embedded
' after doubling their single quotes. The admin writers each open a transaction, run their
' statements, then check objDataObject.ErrorMessage to roll back or commit, returning 1 for
' success or 0 with the reason in the ByRef message argument. The log and approval methods instead
' return a Boolean or a table and rethrow failures, except csUpdateWFTransLogSeq, which discards
' them.
Imports System.Data
Imports System.Windows
Imports System.Web.HttpContext
Imports System.Data.Odbc
Imports System.Data.OleDb

Partial Public Class DataAccessClass

#Region "SQL Declarations"
#End Region


#Region "Log Error for Rollback"
    ''' <summary>
    ''' Writes one row to WORKFLOW_TRANS_LOG, then appends a timestamped entry to the running
    ''' rollback text on the matching WORKFLOW_TRANSACTION row. It returns True once both statements
    ''' have run, whether or not any row matched, and any exception reaches the caller unchanged.
    ''' </summary>
    Public Function cfLogWorkflowRollbackError(ByVal strLVWorkFlowGUID As String, ByVal strLVWorkFlowID As String, ByVal strLVStateName As String, ByVal strLVUserID As String, ByVal strLVErrorMessage As String, ByVal strAssemblyVersion As String, ByVal strAssemblyManifestVersion As String, ByVal strAssemblyDate As String, Optional ByVal TransId As Decimal = 0, Optional ByVal strLVProcessName As String = "", Optional ByVal strLVLOBName As String = "", Optional ByVal strLVGrpName As String = "") As Boolean
        Dim strLVSQL As String
        Dim objDataRow1Data As DataRow
        Dim strINSDate As String
        Try
            If strLVErrorMessage.Length > 4000 Then strLVErrorMessage = strLVErrorMessage.Substring(0, 4000)
            strLVErrorMessage = strLVErrorMessage.Replace("'", "`")

            ' The state ID comes from a subquery on the state name, so an unknown name stores NULL
            ' rather than failing. strAssemblyDate must match the 12-hour DD/MM/YYYY HH:MI:SS AM
            ' mask. TransId defaults to 0 and is concatenated as a bare number.
            strLVSQL = "INSERT INTO INS.WORKFLOW_TRANS_LOG(TXT_WF_TRANS_ID,TXT_USER_ID,TXT_STATE_ID,TXT_ASSEMBLY_VERSION,TXT_ASSEMBLY_MANIFEST_VERSION,DAT_ASSEMBLY_DATETIME,TXT_ROLLBACK_MESSAGE,DAT_INSERT_DATE,NUM_INSERT_TRANS_ID,TXT_LOB_ID,TXT_PROCESSFLOW_ID,USER_GROUP_NAME) VALUES('" & Replace(strLVWorkFlowID, "'", "''") & "','" & Replace(strLVUserID, "'", "''") & "',(SELECT txt_state_id FROM confsys.workflow_state_master t2 WHERE t2.txt_state_name ='" & Replace(strLVStateName, "'", "''") & "'),'" & Replace(strAssemblyVersion, "'", "''") & "','" & Replace(strAssemblyManifestVersion, "'", "''") & "',TO_DATE('" & Replace(strAssemblyDate, "'", "''") & "','DD/MM/YYYY HH:MI:SS AM'),'" & strLVErrorMessage & "',to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am')," & TransId & ",'" & Replace(strLVLOBName, "'", "''") & "','" & Replace(strLVProcessName, "'", "''") & "','" & Replace(strLVGrpName, "'", "''") & "')"
            objDataObject.ExecuteSQL(strLVSQL)
            ' The local clock value is only a fallback. The query below replaces it with database
            ' time when a row comes back, so the stamp in the appended entry follows the same
            ' clock as the insert date.
            strINSDate = Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt")

            strLVSQL = "select to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am') from dual"
            objDataRow1Data = objDataObject.getSQLDataRow(strLVSQL)
            If Not IsNothing(objDataRow1Data) Then
                If Not IsDBNull(objDataRow1Data(0)) Then
                    ' DateTime.ToString uses the current thread culture, so the exact text of the
                    ' stamp depends on that culture.
                    strINSDate = objDataRow1Data(0).ToString
                End If
            End If

            '-----------------------------------------------------------------------
            '-------- Start: First Select and then insert or update data -----------
            '-----------------------------------------------------------------------

            strLVErrorMessage = vbNewLine & strINSDate & " WFSEQ " & strLVWorkFlowID & " " & strLVStateName & " ERROR: " & strLVErrorMessage
            If strLVWorkFlowGUID.Length = 36 Then strLVWorkFlowID = strLVWorkFlowGUID
            ' rownum=1 limits the read to one row's existing message even if the key matches
            ' several rows.
            strLVSQL = "SELECT TXT_ROLLBACK_MESSAGE FROM INS.WORKFLOW_TRANSACTION WHERE " & IIf(strLVWorkFlowID.Length = 36, "TXT_WORKFLOW_GUID", "TXT_WF_TRANS_ID") & "='" & Replace(strLVWorkFlowID, "'", "''") & "' and rownum=1"
            objDataRow1Data = objDataObject.getSQLDataRow(strLVSQL)
            If Not IsNothing(objDataRow1Data) Then
                If Not IsDBNull(objDataRow1Data(0)) Then
                    strLVErrorMessage = objDataRow1Data(0).ToString & strLVErrorMessage
                End If
            End If
            If strLVErrorMessage.Length > 4000 Then strLVErrorMessage = strLVErrorMessage.Substring(0, 4000)

            ' The combined text can contain apostrophes from the stored message, so here they are
            ' doubled instead of replaced. The update touches every row with the chosen key.
            strLVSQL = "UPDATE INS.WORKFLOW_TRANSACTION SET " & _
                            "TXT_ROLLBACK_MESSAGE='" & Replace(strLVErrorMessage, "'", "''") & "'," & _
                            "DAT_MODIFY_DATE=to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am'), " & _
                            "NUM_MODIFY_TRANS_ID=" & TransId & _
                        " WHERE " & IIf(strLVWorkFlowID.Length = 36, "TXT_WORKFLOW_GUID", "TXT_WF_TRANS_ID") & "='" & Replace(strLVWorkFlowID, "'", "''") & "'"
            objDataObject.ExecuteSQL(strLVSQL)
            Return True


        Catch objException As Exception
            Throw objException
        Finally

        End Try
    End Function
    ''' <summary>
    ''' The 36-character test picks the key column for both the existence count and the detail
    ''' query, which joins log rows on the matched transaction's sequence ID. The unqualified table names
    ''' resolve through the session's default schema or synonyms.
    ''' </summary>
    Public Function cfGetErrorLogDetails(ByVal strWFTransID As String, ByVal strLVStateID As String) As DataTable
        Dim strLVSQLLog As String = Nothing
        Dim strLVSQL As String
        Dim objDataTableData As DataTable = Nothing
        Dim objDataRowSelect As DataRow
        Try
            If strWFTransID.Length = 36 Then
                strLVSQL = "SELECT COUNT(1) FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WORKFLOW_GUID='" & Replace(strWFTransID, "'", "''") & "'"
            Else
                strLVSQL = "SELECT COUNT(1) FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WF_TRANS_ID='" & Replace(strWFTransID, "'", "''") & "'"
            End If
            objDataRowSelect = objDataObject.getSQLDataRow(strLVSQL)
            ' The COUNT value is compared late-bound with 0. When no transaction matches,
            ' strLVSQLLog keeps its initial Nothing and is passed to getSQLDataTable as it is.
            If objDataRowSelect(0) > 0 Then
                strLVSQLLog = "SELECT t1.txt_wf_trans_id, t1.dat_modify_date, t2.txt_error_message FROM workflow_trans_log t1,workflow_transaction t2 WHERE " & IIf(strWFTransID.Length = 36, "t2.TXT_WORKFLOW_GUID", "t2.txt_wf_trans_id") & " = '" & _
                        Replace(strWFTransID, "'", "''") & "' AND t1.txt_wf_trans_id=t2.txt_wf_trans_id"
            End If
            objDataTableData = objDataObject.getSQLDataTable(strLVSQLLog)
            If Not IsNothing(objDataTableData) Then
                ' The table is returned as getSQLDataTable built it, with as many rows as the join
                ' produced.
                Return objDataTableData
                'No need to iterate loop as only single row will come as output
            End If
            ' Reached only when getSQLDataTable returns Nothing.
            Return Nothing

        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function
    ''' <summary>
    ''' Re-keys log rows filed under a GUID value to the given transaction ID, which lets the join
    ''' on txt_wf_trans_id in cfGetErrorLogDetails find them. The empty Catch discards every error,
    ''' so callers get no signal that the update failed.
    ''' </summary>
    Public Sub csUpdateWFTransLogSeq(ByVal strLVWORKFLOW_GUID As String, ByVal strLVTransID As String)
        Dim strLVSQL As String
        Dim objDataRowSelect As DataRow
        Try
            strLVSQL = "SELECT COUNT(1) FROM INS.WORKFLOW_TRANS_LOG WHERE TXT_WF_TRANS_ID='" & Replace(strLVWORKFLOW_GUID, "'", "''") & "'"
            objDataRowSelect = objDataObject.getSQLDataRow(strLVSQL)
            ' The count guard means the update runs only when at least one log row carries the
            ' GUID.
            If objDataRowSelect(0) > 0 Then
                'Update workflow transaction log
                strLVSQL = " UPDATE INS.workflow_trans_log set txt_wf_trans_id='" & Replace(strLVTransID, "'", "''") & "' where txt_wf_trans_id='" & Replace(strLVWORKFLOW_GUID, "'", "''") & "'"
                objDataObject.ExecuteSQL(strLVSQL)
            End If
        Catch ex As Exception

        Finally

        End Try
    End Sub


#End Region
#Region "Workflow Process in Admin Panel"
    ''' <summary>
    ''' Both mapping tables are cleared for the map ID inside one transaction. ErrorMessage is
    ''' checked only after both deletes, so a failure in the first still lets the second run before
    ''' the rollback.
    ''' </summary>
    Public Function cfDeleteGrouping(ByVal strMapid As String, ByRef strLVErrMsg As String) As Integer
        Dim strLVSQL As String
        Try
            objDataObject.BeginTransaction()
            strLVSQL = "delete CONFSYS.WORKFLOW_LOB_GRP_WORKFLOW_MAP where TXT_MAP_ID ='" & Replace(strMapid, "'", "''") & "'"
            objDataObject.ExecuteSQL(strLVSQL)

            strLVSQL = "delete CONFSYS.WF_SILVERLIGHT_WORKFLOW_MAP where TXT_MAP_ID ='" & Replace(strMapid, "'", "''") & "'"
            objDataObject.ExecuteSQL(strLVSQL)

            ' A non-empty objDataObject.ErrorMessage, not an exception, is what sends this path to
            ' rollback and a 0 result.
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0                          ' Return Error
            Else
                objDataObject.CommitTransaction()
                Return 1                              ' Return Success
            End If
        Catch objException As Exception
            ' Exceptions are also turned into a rollback and a 0 return, with the exception text
            ' copied to strLVErrMsg.
            objDataObject.RollBackTransaction()
            strLVErrMsg = objException.Message
            Return 0                          ' Return Error
        Finally

        End Try
    End Function


    ' Insert , Update & Delete methods for workflow processes
    Public Function cfInsertProcess(ByVal strLVProcessName As String, _
                                  ByVal numLVInsertTransID As Decimal, _
                                  ByVal dtLVInsertDate As String, _
                                  ByRef strLVErrMsg As String) As Integer
        Dim strNewProcessID As String
        Dim strLVSQL As String
        Dim objDataRowSelect As DataRow
        Try

            ' The duplicate-name count, the ID calculation and the insert all run inside this one
            ' transaction, which every exit path either commits or rolls back.
            objDataObject.BeginTransaction()

            'Check for existing record.
            strLVSQL = "select count(1) CNT from CONFSYS.WORKFLOW_PROCESS_MASTER t1 where t1.TXT_PROCESS_NAME='" & Replace(strLVProcessName, "'", "''") & "'"
            objDataRowSelect = objDataObject.getSQLDataRow(strLVSQL)
            If Not IsNothing(objDataRowSelect) Then
                ' The count is read through its CNT alias. Only an exact name match blocks the
                ' insert.
                If objDataRowSelect("CNT") = 0 Then
                    ' get new row id from Process ID sequence
                    strLVSQL = "select nvl(max(To_Number(TXT_PROCESS_ID)), 0) + 1 NEW_TXT_PROCESS_ID from CONFSYS.WORKFLOW_PROCESS_MASTER"
                    ' The new ID is the numeric maximum plus one. For example, IDs '7' and '12'
                    ' give 13, where a text maximum would have picked '7'. Every TXT_PROCESS_ID
                    ' must be numeric text for To_Number, and on an empty table the NULL maximum
                    ' is taken as 0, so the first ID is 1.
                    strNewProcessID = objDataObject.getSQLDataRow(strLVSQL)("NEW_TXT_PROCESS_ID")
                    ' This ErrorMessage check catches a failed ID query, for example a non-numeric
                    ' ID rejected by To_Number, before the insert is built.
                    If objDataObject.ErrorMessage <> "" Then
                        objDataObject.RollBackTransaction()
                        strLVErrMsg = objDataObject.ErrorMessage
                        Return 0                          ' Return Error
                    End If

                    ' The computed ID is embedded without quote doubling because it comes from a
                    ' number. dtLVInsertDate must use the 24-hour DD/MM/YYYY HH24:MI:SS mask,
                    ' unlike the 12-hour mask in cfLogWorkflowRollbackError.
                    strLVSQL = "insert into CONFSYS.WORKFLOW_PROCESS_MASTER(TXT_PROCESS_ID,TXT_PROCESS_NAME,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE) " & _
                                "values('" & strNewProcessID & "','" & Replace(strLVProcessName, "'", "''") & "'," & numLVInsertTransID & ",TO_DATE('" & Replace(dtLVInsertDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS'))"

                    objDataObject.ExecuteSQL(strLVSQL)

                    If objDataObject.ErrorMessage <> "" Then
                        objDataObject.RollBackTransaction()
                        strLVErrMsg = objDataObject.ErrorMessage
                        Return 0            ' Return Error
                    End If
                Else
                    strLVErrMsg = "Process Name already exists."
                    objDataObject.RollBackTransaction()
                    Return 0                          ' Return Error
                End If
            Else
                ' No row back from the count query is treated as a failed save, not as "no
                ' duplicates".
                strLVErrMsg = "Error in Process Name save."
                objDataObject.RollBackTransaction()
                Return 0                          ' Return Error
            End If

            ' Commit is reached only after the name check, the ID query and the insert have all
            ' left ErrorMessage empty.
            objDataObject.CommitTransaction()
            Return 1                              ' Return Success

        Catch objException As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = objException.Message
            Return 0                          ' Return Error
        Finally

        End Try

    End Function

    Public Function cfUpdateProcess(ByVal strLVProcessID As String, _
                                ByVal strLVProcessName As String, _
                                ByVal numLVModifyTransID As Decimal, _
                                ByVal dtLVModifyDate As String, _
                                ByRef strLVErrMsg As String) As Integer

        Dim strLVSQL As String
        Dim objDataRowSelect As DataRow
        Try
            ' The duplicate check and the rename share one transaction, so the rename never
            ' commits after a failed check.
            objDataObject.BeginTransaction()

            'Check for existing record.
            strLVSQL = "select count(1) CNT from CONFSYS.WORKFLOW_PROCESS_MASTER t1 where t1.TXT_PROCESS_NAME='" & Replace(strLVProcessName, "'", "''") & "' and t1.TXT_PROCESS_ID <> '" & Replace(strLVProcessID, "'", "''") & "'"
            ' The count excludes the row being renamed, so saving a process under its current name
            ' is allowed.
            objDataRowSelect = objDataObject.getSQLDataRow(strLVSQL)
            If Not IsNothing(objDataRowSelect) Then
                If objDataRowSelect("CNT") = 0 Then
                    ' The row is matched by process ID. If no row has that ID, nothing changes,
                    ' and the method still returns 1 as long as ErrorMessage stays empty.
                    strLVSQL = "update CONFSYS.WORKFLOW_PROCESS_MASTER set " & _
                                "TXT_PROCESS_NAME = '" & Replace(strLVProcessName, "'", "''") & "'," & _
                                "NUM_MODIFY_TRANS_ID=" & numLVModifyTransID & " , " & _
                                "DAT_MODIFY_DATE=TO_DATE('" & Replace(dtLVModifyDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS') where " & _
                                "TXT_PROCESS_ID = '" & Replace(strLVProcessID, "'", "''") & "'"

                    objDataObject.ExecuteSQL(strLVSQL)

                    If objDataObject.ErrorMessage <> "" Then
                        objDataObject.RollBackTransaction()
                        strLVErrMsg = objDataObject.ErrorMessage
                        Return 0                          ' Return Error
                    End If
                Else
                    strLVErrMsg = "Process Name already exists."
                    objDataObject.RollBackTransaction()
                    Return 0                          ' Return Error
                End If
            Else
                ' An empty result from the count query counts as a failure, as it does in
                ' cfInsertProcess.
                strLVErrMsg = "Error in Process Name save."
                objDataObject.RollBackTransaction()
                Return 0                          ' Return Error
            End If

            objDataObject.CommitTransaction()
            Return 1                              ' Return Success

        Catch objException As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = objException.Message
            Return 0                          ' Return Error
        Finally

        End Try
    End Function

    Public Function cfDeleteProcess(ByVal strLVProcessID As String, ByRef strLVErrMsg As String) As Integer
        Dim strLVSQL As String
        Try
            ' Deletes exactly one master row by ID. An ID with no row still commits and returns 1
            ' when ErrorMessage is empty.
            objDataObject.BeginTransaction()

            strLVSQL = "delete CONFSYS.WORKFLOW_PROCESS_MASTER where TXT_PROCESS_ID = '" & Replace(strLVProcessID, "'", "''") & "'"
            objDataObject.ExecuteSQL(strLVSQL)

            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0                          ' Return Error
            Else
                objDataObject.CommitTransaction()
                Return 1                              ' Return Success
            End If
        Catch objException As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = objException.Message
            Return 0                          ' Return Error
        Finally

        End Try

    End Function

#End Region

#Region "Workflow Admin Panel"
    Public Function cfInsertWorkflow(ByVal strLVWorkflowName As String, _
                                      ByVal strLVWorkflowCaption As String, _
                                      ByVal numLVInsertTransID As Decimal, _
                                      ByVal dtLVInsertDate As String, _
                                      ByRef strLVErrMsg As String) As Integer
        Dim strNewWorkflowID As String
        Dim strLVSQL As String
        Dim objDataRowSelect As DataRow
        Try

            ' This mirrors cfInsertProcess for WORKFLOW_MASTER, adding a caption column; a name
            ' match blocks the insert with a message.
            objDataObject.BeginTransaction()
            'Check for existing record.
            strLVSQL = "select count(1) CNT from CONFSYS.WORKFLOW_MASTER t1 where t1.TXT_WORKFLOW_NAME ='" & Replace(strLVWorkflowName, "'", "''") & "' "

            objDataRowSelect = objDataObject.getSQLDataRow(strLVSQL)
            If Not IsNothing(objDataRowSelect) Then
                ' An existing name rolls back and returns 0, carrying the duplicate message
                ' instead of a database error.
                If objDataRowSelect("CNT") = 0 Then
                    ' get new row id from Workflow ID sequence
                    strLVSQL = "select nvl(max(To_Number(TXT_WORKFLOW_ID)), 0) + 1 NEW_TXT_WORKFLOW_ID from CONFSYS.WORKFLOW_MASTER"
                    ' A non-numeric TXT_WORKFLOW_ID anywhere in the table makes To_Number fail; an
                    ' empty table takes the NULL maximum as 0, giving 1 here.
                    strNewWorkflowID = objDataObject.getSQLDataRow(strLVSQL)("NEW_TXT_WORKFLOW_ID")
                    If objDataObject.ErrorMessage <> "" Then
                        objDataObject.RollBackTransaction()
                        strLVErrMsg = objDataObject.ErrorMessage
                        Return 0                          ' Return Error
                    End If

                    ' The ID from the max-plus-one query is embedded as is; the name, caption and
                    ' date text are quote-doubled. The date must follow the 24-hour mask.
                    strLVSQL = "insert into CONFSYS.WORKFLOW_MASTER(TXT_WORKFLOW_ID,TXT_WORKFLOW_NAME,TXT_WORKFLOW_CAPTION,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE) " & _
                                "values('" & strNewWorkflowID & "','" & Replace(strLVWorkflowName, "'", "''") & "','" & Replace(strLVWorkflowCaption, "'", "''") & "'," & numLVInsertTransID & ",TO_DATE('" & Replace(dtLVInsertDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS'))"

                    objDataObject.ExecuteSQL(strLVSQL)

                    If objDataObject.ErrorMessage <> "" Then
                        objDataObject.RollBackTransaction()
                        strLVErrMsg = objDataObject.ErrorMessage
                        Return 0            ' Return Error
                    End If
                Else
                    strLVErrMsg = "Workflow Name already exists."
                    objDataObject.RollBackTransaction()
                    Return 0                          ' Return Error
                End If
            Else
                strLVErrMsg = "Error in Workflow save."
                objDataObject.RollBackTransaction()
                Return 0                          ' Return Error
            End If

            objDataObject.CommitTransaction()
            Return 1                              ' Return Success

        Catch objException As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = objException.Message
            Return 0                          ' Return Error
        Finally

        End Try

    End Function

    Public Function cfUpdateWorkflow(ByVal strLVWorkflowID As String, _
                                ByVal strLVWorkflowName As String, _
                                ByVal strLVWorkflowCaption As String, _
                                ByVal numLVModifyTransID As Decimal, _
                                ByVal dtLVModifyDate As String, _
                                ByRef strLVErrMsg As String) As Integer

        Dim strLVSQL As String
        Try
            ' Unlike cfUpdateProcess, no name count runs first, so the update is attempted
            ' whatever names other workflows carry.
            objDataObject.BeginTransaction()

            strLVSQL = "update CONFSYS.WORKFLOW_MASTER set " & _
                        "TXT_WORKFLOW_NAME = '" & Replace(strLVWorkflowName, "'", "''") & "'," & _
                        "TXT_WORKFLOW_CAPTION='" & Replace(strLVWorkflowCaption, "'", "''") & "', " & _
                        "NUM_MODIFY_TRANS_ID=" & numLVModifyTransID & " , " & _
                        "DAT_MODIFY_DATE=TO_DATE('" & Replace(dtLVModifyDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS') where " & _
                        "TXT_WORKFLOW_ID = '" & Replace(strLVWorkflowID, "'", "''") & "'"

            ' Name, caption and modify stamp are rewritten together for the row with the given
            ' workflow ID; no matching row still ends in commit.
            objDataObject.ExecuteSQL(strLVSQL)

            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0                          ' Return Error
            End If

            objDataObject.CommitTransaction()
            Return 1                              ' Return Success

        Catch objException As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = objException.Message
            Return 0                          ' Return Error
        Finally

        End Try

    End Function

    Public Function cfDeleteWorkflow(ByVal strLVWorkflowID As String, ByRef strLVErrMsg As String) As Integer
        Dim strLVSQL As String
        Try
            ' Removes the master row by ID only; rows elsewhere that refer to this workflow ID are
            ' not touched here.
            objDataObject.BeginTransaction()

            strLVSQL = "delete CONFSYS.WORKFLOW_MASTER where TXT_WORKFLOW_ID = '" & Replace(strLVWorkflowID, "'", "''") & "'"
            objDataObject.ExecuteSQL(strLVSQL)

            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0                          ' Return Error
            Else
                objDataObject.CommitTransaction()
                Return 1                              ' Return Success
            End If
        Catch objException As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = objException.Message
            Return 0                          ' Return Error
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Decides in order: an INTERMEDIATE action on the linked state returns False at once;
    ''' otherwise a request row with status 'I' returns True; otherwise True comes only from a
    ''' linked transaction whose status is NRI. Any failure is rethrown.
    ''' </summary>
    Public Function cfIsApprovalPending(ByVal strLVWorkflowGUID As String) As Boolean
        Dim strLVSQL As String
        Dim objDataRoot As DataRow
        Try
            strLVSQL = "SELECT " _
                        & "T1.TXT_OTHER_STATE_INFO " _
                        & "FROM WORKFLOW_LINKID_MAPPING T1,GEN_PROP_INFORMATION_TAB T2,WORKFLOW_STATE_MASTER T3 " _
                        & "WHERE(T1.TXT_LINK_ID = T2.NUM_REFERENCE_NUMBER) AND T1.TXT_LINK_ID_STATE = T3.TXT_STATE_ID " _
                        & "AND T3.TXT_THRU_PROD_CONFIG = 1 AND T1.TXT_WORKFLOW_GUID = '" & Replace(strLVWorkflowGUID, "'", "''") & "'"

            ' Only the single row that getSQLDataRow returns is inspected, even if several link
            ' mappings meet the join conditions.
            objDataRoot = objDataObject.getSQLDataRow(strLVSQL)
            If Not IsNothing(objDataRoot) Then
                If Not IsDBNull(objDataRoot("TXT_OTHER_STATE_INFO")) Then
                    Dim strExistingState As String = objDataRoot("TXT_OTHER_STATE_INFO")
                    ' The action is the text after the first underscore. For example,
                    ' "APPROVAL_INTERMEDIATE" has its underscore at position 9 of 21 characters,
                    ' so Right keeps 12 characters, "INTERMEDIATE". With no underscore, InStr
                    ' gives 0 and the whole value is compared.
                    Dim numPosition As Integer = InStr(strExistingState, "_")
                    Dim strWFAction As String = Right(objDataRoot("TXT_OTHER_STATE_INFO"), strExistingState.Length - numPosition)
                    If strWFAction = "INTERMEDIATE" Then
                        Return False
                    End If
                End If
            End If

            ' REQUEST_STATUS 'I' marks the request rows that count as pending for this workflow
            ' GUID.
            strLVSQL = "SELECT REQUESTID FROM CNFGTR_REQUEST WHERE REQUEST_STATUS = 'I' AND TXT_WORKFLOW_APPR_GUID= '" & Replace(strLVWorkflowGUID, "'", "''") & "'"
            objDataRoot = objDataObject.getSQLDataRow(strLVSQL)
            If Not IsNothing(objDataRoot) Then
                ' A returned row with a null REQUESTID is not taken as pending; it falls through
                ' to the same transaction status check used when no row comes back.
                If Not IsDBNull(objDataRoot(0)) Then
                    Return True
                Else
                    strLVSQL = "SELECT STATUS FROM INS.CNFGTR_D_ALL_TRANSACTIONS WHERE TRANS_ID IN (SELECT T1.TXT_LINK_ID FROM WORKFLOW_LINKID_MAPPING T1,WORKFLOW_STATE_MASTER T2 WHERE  T1.TXT_LINK_ID_STATE = T2.TXT_STATE_ID AND T1.TXT_WORKFLOW_GUID = '" & Replace(strLVWorkflowGUID, "'", "''") & "')"
                    objDataRoot = objDataObject.getSQLDataRow(strLVSQL)
                    If Not IsNothing(objDataRoot) Then
                        If Not IsDBNull(objDataRoot(0)) Then
                            ' ToUpper makes the comparison ignore case, so "nri" also counts as
                            ' pending.
                            If CType(objDataRoot(0).ToString, String).ToUpper = "NRI" Then
                                Return True
                            Else
                                Return False
                            End If
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                End If
            Else
                strLVSQL = "SELECT STATUS FROM INS.CNFGTR_D_ALL_TRANSACTIONS WHERE TRANS_ID IN (SELECT T1.TXT_LINK_ID FROM WORKFLOW_LINKID_MAPPING T1,WORKFLOW_STATE_MASTER T2 WHERE  T1.TXT_LINK_ID_STATE = T2.TXT_STATE_ID AND T1.TXT_WORKFLOW_GUID = '" & Replace(strLVWorkflowGUID, "'", "''") & "')"
                objDataRoot = objDataObject.getSQLDataRow(strLVSQL)
                If Not IsNothing(objDataRoot) Then
                    If Not IsDBNull(objDataRoot(0)) Then
                        If CType(objDataRoot(0).ToString, String).ToUpper = "NRI" Then
                            Return True
                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when the linked transaction has a non-null status other than NRI, ignoring
    ''' case, and at least one CNFGTR_RI_UW_MAP row references a linked ID. There is no Try block,
    ''' so query exceptions reach the caller directly.
    ''' </summary>
    Public Function cfIsRIApprovalApproved(ByVal strLVWorkflowGUID As String) As Boolean
        Dim strLVSQL As String
        Dim objDataRoot As DataRow

        strLVSQL = "SELECT STATUS FROM INS.CNFGTR_D_ALL_TRANSACTIONS WHERE TRANS_ID IN (SELECT T1.TXT_LINK_ID FROM WORKFLOW_LINKID_MAPPING T1,WORKFLOW_STATE_MASTER T2 WHERE  T1.TXT_LINK_ID_STATE = T2.TXT_STATE_ID AND T1.TXT_WORKFLOW_GUID = '" & Replace(strLVWorkflowGUID, "'", "''") & "')"
        objDataRoot = objDataObject.getSQLDataRow(strLVSQL)
        If Not IsNothing(objDataRoot) Then
            If Not IsDBNull(objDataRoot(0)) Then
                ' This is the opposite test to the NRI check in cfIsApprovalPending, so a workflow
                ' cannot pass both status tests with the same status value.
                If CType(objDataRoot(0).ToString, String).ToUpper <> "NRI" Then
                    strLVSQL = "SELECT COUNT(1) FROM INS.CNFGTR_RI_UW_MAP WHERE REF_NO IN (SELECT T1.TXT_LINK_ID FROM WORKFLOW_LINKID_MAPPING T1,WORKFLOW_STATE_MASTER T2 WHERE  T1.TXT_LINK_ID_STATE = T2.TXT_STATE_ID AND T1.TXT_WORKFLOW_GUID = '" & Replace(strLVWorkflowGUID, "'", "''") & "')"
                    objDataRoot = objDataObject.getSQLDataRow(strLVSQL)
                    If Not IsNothing(objDataRoot) Then
                        ' The COUNT value is compared late-bound with 0; one matching mapping row
                        ' is enough for True.
                        If objDataRoot(0) > 0 Then
                            Return True
                        End If
                    End If
                End If
            End If
        End If
        ' Every other path ends here, including no linked transaction, a null or NRI status, and
        ' zero mapping rows.
        Return False
    End Function

#End Region

End Class
