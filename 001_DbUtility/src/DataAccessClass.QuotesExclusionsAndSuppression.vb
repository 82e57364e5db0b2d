' Reads and maintains workflow configuration for quotes: which workflow state acts as the quote
' state, whether a workflow or proposal is a quote, which products are excluded per process and
' LOB, and whether approval requests are left open or suppressed per state. Every method builds
' its SQL text by hand, doubling single quotes in string inputs, and runs it through the shared
' objDataObject. Write methods that need several statements bracket them with BeginTransaction and
' then CommitTransaction or RollBackTransaction on that same object. Failures are reported in
' different ways: read helpers mostly swallow exceptions and return "" or Nothing, quote checks
' rethrow, and write helpers return False or 0 with an error message.
Imports System
Imports System.Data
Imports System.Web

Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports Microsoft.VisualBasic
Imports System.Web.HttpContext

Partial Public Class DataAccessClass

#Region "Underwriter - LOB"

    ''' <summary>
    ''' Returns a comma-joined list with one entry per transition row of the workflow instance. Each
    ''' entry is the state name that the current state's TXT_START_COMP_LINK_ID points to. The list
    ''' is "" when there are no rows, when the table is Nothing, or on any exception. A NULL name
    ''' becomes an empty entry, and the order follows whatever order the database returns.
    ''' </summary>
    Public Function cfGetLastVisitedState(ByVal strLVWorkFlowTransID As String) As String
        Dim strSQLQuery As String
        Dim StaeDR As DataTable
        Dim strLVStatesList As String = ""
        Try


            strSQLQuery = "SELECT (SELECT c.TXT_STATE_NAME FROM CONFSYS.WORKFLOW_STATE_MASTER c WHERE b.TXT_START_COMP_LINK_ID=c.TXT_STATE_ID) FROM INS.WORKFLOW_STATE_TRANSITION a,CONFSYS.WORKFLOW_STATE_MASTER b WHERE a.TXT_CURRENT_STATE_ID=b.TXT_STATE_ID AND a.TXT_WORKFLOW_GUID='" & Replace(strLVWorkFlowTransID, "'", "''") & "'"
            StaeDR = objDataObject.getSQLDataTable(strSQLQuery)
            If Not IsNothing(StaeDR) Then
                For Each CoDr As DataRow In StaeDR.Rows
                    ' The first entry is written without a leading comma; later entries are
                    ' prefixed with one.
                    If strLVStatesList = "" Then
                        strLVStatesList = CoDr(0).ToString()
                    Else
                        strLVStatesList = strLVStatesList & "," & CoDr(0).ToString()
                    End If
                Next
                Return strLVStatesList
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        Finally

        End Try
    End Function

    ''' <summary>
    ''' True only when StateName links, through TXT_START_COMP_LINK_ID, to the state flagged
    ''' TXT_THRU_PROD_CONFIG=1, and this workflow's mapping row for that linked state has
    ''' TXT_OTHER_STATE_INFO starting with "NEWPOLICY_" or equal to "NEWPOLICY".
    ''' </summary>
    Public Function cfIsWorkFlowQuoteState(ByVal WorkflowGUID As String, ByVal StateName As String) As Boolean
        Try
            ' Blank or missing arguments short-circuit to False before any query runs.
            If Not IsNothing(WorkflowGUID) AndAlso Not IsNothing(StateName) AndAlso WorkflowGUID.Trim <> "" AndAlso StateName.Trim <> "" Then
                Dim strSQLQuery As String
                Dim dr As DataRow
                Dim strStateLinkID As String

                ' The inner SELECT must return at most one row. Duplicate state names make the
                ' database raise an error, and Catch rethrows it.
                strSQLQuery = "select TXT_STATE_ID from CONFSYS.WORKFLOW_STATE_MASTER where TXT_THRU_PROD_CONFIG=1 and TXT_STATE_ID=(select TXT_START_COMP_LINK_ID from CONFSYS.WORKFLOW_STATE_MASTER where TXT_STATE_NAME='" & Replace(StateName, "'", "''") & "')"
                dr = objDataObject.getSQLDataRow(strSQLQuery)
                If Not IsNothing(dr) AndAlso Not IsDBNull(dr(0)) Then
                    strStateLinkID = dr(0).ToString()
                    ' The link ID is concatenated without quotes, so it is compared as a numeric
                    ' literal.
                    strSQLQuery = "select TXT_OTHER_STATE_INFO from INS.WORKFLOW_LINKID_MAPPING where TXT_WORKFLOW_GUID='" & Replace(WorkflowGUID, "'", "''") & "' and TXT_LINK_ID_STATE=" & strStateLinkID
                    dr = objDataObject.getSQLDataRow(strSQLQuery)
                    If Not IsNothing(dr) AndAlso Not IsDBNull(dr(0)) Then
                        ' Only the text before the first underscore is compared; for example
                        ' "NEWPOLICY_A1" gives "NEWPOLICY" and the result is True.
                        Dim strLOB As String = dr(0).ToString.Split("_"c)(0)
                        If strLOB = "NEWPOLICY" Then Return True
                    End If
                End If
            End If
            Return False
        Catch ex As Exception
            Throw ex
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Returns the name of the first row flagged TXT_THRU_PROD_CONFIG=1, or "" when there is none.
    ''' If several states carry the flag, which one comes back depends on the database's row order.
    ''' </summary>
    Public Function cfGetWFQuoteStateName() As String
        Try
            Dim strSQLQuery As String
            Dim dr As DataRow

            strSQLQuery = "select TXT_STATE_NAME from CONFSYS.WORKFLOW_STATE_MASTER where TXT_THRU_PROD_CONFIG=1"
            dr = objDataObject.getSQLDataRow(strSQLQuery)
            If Not IsNothing(dr) AndAlso Not IsDBNull(dr(0)) Then
                Return dr(0).ToString()
            Else
                Return ""
            End If
        Catch ex As Exception
            Throw ex
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Checks whether any WORKFLOW_TRANSACTION row for this workflow GUID has TXT_IS_QUOTE=1.
    ''' </summary>
    Public Function cfIsWFQuoteTransaction(ByVal WorkflowGUID As String) As Boolean
        Try
            If Not IsNothing(WorkflowGUID) AndAlso WorkflowGUID.Trim <> "" Then
                Dim strSQLQuery As String
                Dim dr As DataRow

                strSQLQuery = "select count(*) from INS.WORKFLOW_TRANSACTION where TXT_WF_TRANS_ID='" & Replace(WorkflowGUID, "'", "''") & "' and TXT_IS_QUOTE=1"
                dr = objDataObject.getSQLDataRow(strSQLQuery)
                ' dr(0) is compared late-bound against 0, so a count of 1 or more gives True.
                If Not IsNothing(dr) AndAlso dr(0) > 0 Then Return True
            End If
            Return False
        Catch ex As Exception
            Throw ex
        Finally

        End Try
    End Function

    ''' <summary>
    ''' With IsModifiedProposal set, the check looks at the predecessor transaction recorded in
    ''' CNFGTR_TRAN_STAT_HIST instead of ReferenceNo itself. Any database error yields False rather
    ''' than an exception.
    ''' </summary>
    Public Function cfIsQuoteProposal(ByVal ReferenceNo As String, Optional ByVal IsModifiedProposal As Boolean = False) As Boolean
        Try
            If Not IsNothing(ReferenceNo) AndAlso ReferenceNo.Trim <> "" Then
                Dim strSQLQuery As String
                Dim dr As DataRow

                If (IsModifiedProposal = False) Then
                    strSQLQuery = "SELECT count(*) from INS.CNFGTR_D_ALL_TRANSACTIONS WHERE TRANS_ID='" & Replace(ReferenceNo, "'", "''") & "' AND STATUS='QUOTE'"
                Else
                    ' The history subquery must return at most one old ID; more than one row
                    ' raises an error, which is reported as False.
                    strSQLQuery = "SELECT count(*) from INS.CNFGTR_D_ALL_TRANSACTIONS WHERE TRANS_ID=(SELECT TRANSACTION_ID_OLD from INS.CNFGTR_TRAN_STAT_HIST WHERE TRANSACTION_ID='" & Replace(ReferenceNo, "'", "''") & "') AND STATUS='QUOTE'"
                End If

                dr = objDataObject.getSQLDataRow(strSQLQuery)
                If Not IsNothing(dr) AndAlso dr(0) > 0 Then Return True
            End If
            Return False
        Catch ex As Exception
            Return False
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Marks every WORKFLOW_TRANSACTION row for the GUID as a quote and stamps TransId, which is 0
    ''' when omitted. Success is judged only by objDataObject.ErrorMessage being empty after the
    ''' call.
    ''' </summary>
    Public Function csUpdateWFIsQuoteStatus(ByVal WorkflowGUID As String, Optional ByVal TransId As Decimal = 0) As Boolean
        Try
            If Not IsNothing(WorkflowGUID) AndAlso WorkflowGUID.Trim <> "" Then
                Dim strSQL As String
                strSQL = "UPDATE INS.WORKFLOW_TRANSACTION SET TXT_IS_QUOTE = 1 , NUM_MODIFY_TRANS_ID=" & TransId & " WHERE TXT_WF_TRANS_ID='" & Replace(WorkflowGUID, "'", "''") & "'"
                objDataObject.ExecuteSQL(strSQL)
                If objDataObject.ErrorMessage = "" Then
                    Return True
                End If
            End If
            Return False
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Lists the products visible to the role under the LOB directory or its direct child
    ''' directories. The outer join (+) on WORKFLOW_LOB_PROD_EXCLUSION keeps every product. The
    ''' exclusion columns TXTLOB_ID, NODE_INDEX and TXT_PROCESS_ID are NULL for products with no
    ''' exclusion row.
    ''' </summary>
    Public Function cfGetProcessLOBWiseExcludedProducts(ByVal strLVLOB As String, ByVal strLVUserRole As String) As DataTable
        Dim strSQLQuery As String

        strSQLQuery = "SELECT T2.NODEINDX,T2.NODENAME,T2.NODECAP,PRODCODE,T4.TXTLOB_ID,T4.NODEINDX as NODE_INDEX,T4.TXT_PROCESS_ID " &
                      "FROM CONFSYS.CNFGTR_DIR_PROD_MAP T1,CONFSYS.CNFGTR_NODE_MSTR T2,INS.UW_INDEX_CODE_MAP T3,CONFSYS.WORKFLOW_LOB_PROD_EXCLUSION T4 " &
                      "WHERE T1.NODEINDX = T2.NODEINDX AND T1.NODEINDX =T3.PRODINDEX AND T2.NODEINDX in " &
                      "(SELECT PRODINDX FROM CONFSYS.CNFGTR_PRIV_GRP_PROD_MOP T4,CONFSYS.CNFGTR_MOD_NODE_MAP T5 WHERE T4.PRODINDX = T5.NODEINDX AND T5.SHOW_PRODUCT = 1 AND GRPID = '" & Replace(strLVUserRole, "'", "") & "') AND (DIRINDX = '" & Replace(strLVLOB, "'", "''") & "' OR DIRINDX IN (SELECT DIRINDX FROM CNFGTR_DIR_MAP WHERE PARENTINDX ='" & Replace(strLVLOB, "'", "''") & "')) " &
                      "AND T2.NODEINDX = T4.NODEINDX (+) ORDER BY T2.NODECAP"

        Return objDataObject.getSQLDataTable(strSQLQuery)
    End Function

    ''' <summary>
    ''' Replaces the whole exclusion set for one process and LOB in a single transaction: it deletes
    ''' all existing rows, then inserts one row per comma-separated node index. Any ExecuteSQL error
    ''' is turned into an exception, so the Catch rolls everything back and returns the message
    ''' through errMsg.
    ''' </summary>
    Public Function cfUpdateProcessLOBWiseExcludedProducts(ByVal strLVProcessId As String, ByVal strLVLOBId As String, ByVal strLVProducts As String, ByRef errMsg As String) As Boolean
        Dim strSQLQuery As String
        Dim dictProdIndex() As String
        Dim strNodeIndex As String

        Try
            objDataObject.BeginTransaction()

            strSQLQuery = "DELETE FROM CONFSYS.WORKFLOW_LOB_PROD_EXCLUSION WHERE TXTLOB_ID = '" & Replace(strLVLOBId, "'", "''") & "' AND TXT_PROCESS_ID = '" & Replace(strLVProcessId, "'", "''") & "'"
            objDataObject.ExecuteSQL(strSQLQuery)
            If objDataObject.ErrorMessage <> "" Then Throw New Exception(objDataObject.ErrorMessage)

            ' Empty entries are skipped, so "5,,7," inserts only 5 and 7, and "" just clears the
            ' set. A Nothing list throws here and ends in the rollback path.
            dictProdIndex = strLVProducts.Split(","c)
            For Each strNodeIndex In dictProdIndex
                If String.IsNullOrEmpty(strNodeIndex) Then Continue For
                strSQLQuery = "INSERT INTO CONFSYS.WORKFLOW_LOB_PROD_EXCLUSION (TXTLOB_ID,NODEINDX,TXT_PROCESS_ID) VALUES ('" & Replace(strLVLOBId, "'", "''") & "', '" & Replace(strNodeIndex, "'", "''") & "', '" & Replace(strLVProcessId, "'", "''") & "')"
                objDataObject.ExecuteSQL(strSQLQuery)
                If objDataObject.ErrorMessage <> "" Then Throw New Exception(objDataObject.ErrorMessage)
            Next

            objDataObject.CommitTransaction()

            Return True
        Catch ex As Exception
            errMsg = ex.Message
            objDataObject.RollBackTransaction()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns the distinct excluded node indexes, comma-joined, for the LOB and process mapped to
    ''' this user group and workflow name. On no rows or any error it returns "".
    ''' </summary>
    Public Function cfGetProcessLOBWiseExcludedProdList(ByVal strLVWorkflowName As String, ByVal strLVLOBId As String, ByVal strLVUserGrp As String) As String
        Dim strSQLQuery As String
        Dim ExclProdDt As DataTable
        Dim ProdDr As DataRow
        Dim ProdList As String

        Try
            strSQLQuery = "SELECT NODEINDX FROM CONFSYS.WORKFLOW_LOB_GRP_WORKFLOW_MAP a, CONFSYS.WORKFLOW_LOB_PROD_EXCLUSION b WHERE a.TXTLOB_ID = b.TXTLOB_ID AND a.TXT_PROCESS_ID = b.TXT_PROCESS_ID AND a.TXT_GRP_ID='" & Replace(strLVUserGrp, "'", "''") & "' AND b.TXTLOB_ID='" & Replace(strLVLOBId, "'", "''") & "' AND a.TXT_WORKFLOW_ID=(SELECT TXT_WORKFLOW_ID FROM CONFSYS.WORKFLOW_MASTER WHERE TXT_WORKFLOW_NAME='" & Replace(strLVWorkflowName, "'", "''") & "')"
            ExclProdDt = objDataObject.getSQLDataTable(strSQLQuery)

            If Not IsNothing(ExclProdDt) AndAlso ExclProdDt.Rows.Count > 0 Then
                ProdList = ""
                For Each ProdDr In ExclProdDt.Rows
                    ' Wrapping both the list and the candidate in commas makes the duplicate check
                    ' match whole entries only. For rows 10, 12, 10, the third check tests
                    ' ",10,12,," for ",10," and skips it, giving "10,12".
                    If Not IsDBNull(ProdDr(0)) AndAlso Not ("," & ProdList & ",").Contains("," & ProdDr(0).ToString & ",") Then
                        ProdList = ProdList & ProdDr(0).ToString & ","
                    End If
                Next
                ' Each kept entry adds a trailing comma, which is trimmed off before returning.
                Return ProdList.Trim(","c)
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Applies the workflow state's approval open/suppress flag to the linked CNFGTR_REQUEST rows.
    ''' Flag "0" sets REQUEST_STATUS 'A' and returns True. Flag "1" sets 'I' and returns False, and
    ''' so does a missing row or any other flag value, but without updating anything.
    ''' </summary>
    Public Function cfSuppressOpenApprovalState(ByVal strLVWorkFlowGUID As String, ByVal strLVStateName As String, ByVal strLVLinkID As String, Optional ByVal TransId As Decimal = 0) As Boolean
        Dim drLVMasterDetails As DataRow
        Dim strLVSQLQuery As String = ""
        Dim strLVSQLUpdateReuest As String = ""

        Try
            strLVSQLQuery = "SELECT NUM_APRV_OPEN_SUPPRESS_STATE FROM CONFSYS.WORKFLOW_APPROVAL_OPEN_STATE WHERE TXT_WORKFLOW_ID = (SELECT TXT_WORKFLOW_ID FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WF_TRANS_ID = '" & Replace(strLVWorkFlowGUID, "'", "''") & "') AND TXT_STATE_ID = (SELECT TXT_STATE_ID FROM CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_NAME = '" & Replace(strLVStateName, "'", "''") & "')"
            drLVMasterDetails = objDataObject.getSQLDataRow(strLVSQLQuery)

            If Not IsNothing(drLVMasterDetails) Then
                If drLVMasterDetails(0).ToString() = "0" Then
                    ' With no link ID given, the update covers every link ID mapped to this
                    ' workflow GUID, matched against either TRANS_NO or TXT_DEAL_ID.
                    If strLVLinkID = "" Then
                        strLVSQLUpdateReuest = "UPDATE INS.CNFGTR_REQUEST SET REQUEST_STATUS = 'A' ,NUM_MODIFY_TRANS_ID=" & TransId & " WHERE (TRANS_NO IN (SELECT T1.TXT_LINK_ID " &
                                               "FROM WORKFLOW_LINKID_MAPPING T1,WORKFLOW_STATE_MASTER T2 " &
                                               "WHERE  T1.TXT_LINK_ID_STATE = T2.TXT_STATE_ID AND " &
                                               "T1.TXT_WORKFLOW_GUID = '" & Replace(strLVWorkFlowGUID, "'", "''") & "') OR " &
                                               "TXT_DEAL_ID IN (SELECT T1.TXT_LINK_ID " &
                                               "FROM WORKFLOW_LINKID_MAPPING T1,WORKFLOW_STATE_MASTER T2 " &
                                               "WHERE  T1.TXT_LINK_ID_STATE = T2.TXT_STATE_ID AND " &
                                               "T1.TXT_WORKFLOW_GUID = '" & Replace(strLVWorkFlowGUID, "'", "''") & "'))"
                    Else
                        ' A given link ID is treated as one quoted value, not as a list, and is
                        ' matched against TRANS_NO or TXT_DEAL_ID.
                        strLVSQLUpdateReuest = "UPDATE INS.CNFGTR_REQUEST SET REQUEST_STATUS = 'A',NUM_MODIFY_TRANS_ID=" & TransId & " WHERE (TRANS_NO IN ('" & Replace(strLVLinkID, "'", "''") & "') OR TXT_DEAL_ID IN ('" & Replace(strLVLinkID, "'", "''") & "'))"
                    End If
                    objDataObject.ExecuteSQL(strLVSQLUpdateReuest)
                    Return True
                ElseIf drLVMasterDetails(0).ToString() = "1" Then
                    ' Same two targeting modes as above, but the status written is 'I'.
                    If strLVLinkID = "" Then
                        strLVSQLUpdateReuest = "UPDATE INS.CNFGTR_REQUEST SET REQUEST_STATUS = 'I',NUM_MODIFY_TRANS_ID=" & TransId & " WHERE (TRANS_NO IN (SELECT T1.TXT_LINK_ID " &
                                                "FROM WORKFLOW_LINKID_MAPPING T1,WORKFLOW_STATE_MASTER T2 " &
                                                "WHERE  T1.TXT_LINK_ID_STATE = T2.TXT_STATE_ID AND " &
                                                "T1.TXT_WORKFLOW_GUID = '" & Replace(strLVWorkFlowGUID, "'", "''") & "') OR " &
                                                "TXT_DEAL_ID IN (SELECT T1.TXT_LINK_ID " &
                                                "FROM WORKFLOW_LINKID_MAPPING T1,WORKFLOW_STATE_MASTER T2 " &
                                                "WHERE  T1.TXT_LINK_ID_STATE = T2.TXT_STATE_ID AND " &
                                                "T1.TXT_WORKFLOW_GUID = '" & Replace(strLVWorkFlowGUID, "'", "''") & "'))"
                    Else
                        strLVSQLUpdateReuest = "UPDATE INS.CNFGTR_REQUEST SET REQUEST_STATUS = 'I',NUM_MODIFY_TRANS_ID=" & TransId & " WHERE (TRANS_NO IN ('" & Replace(strLVLinkID, "'", "''") & "') OR TXT_DEAL_ID IN ('" & Replace(strLVLinkID, "'", "''") & "'))"
                    End If
                    objDataObject.ExecuteSQL(strLVSQLUpdateReuest)
                    Return False
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per state whose name appears in strLVInitStateIDs and which has a display
    ''' name. The outer joins keep states with no WORKFLOW_APPROVAL_OPEN_STATE row for this
    ''' workflow, and those rows show NULL for the workflow ID and flag. Any error returns Nothing.
    ''' </summary>
    Public Function cfGetStateApprovalSuppressOpenDetails(ByVal strLVWorkflowID As String, ByVal strLVInitStateIDs As String) As DataTable
        Dim strLVSQLQuery As String
        Dim StateDt As DataTable

        Try
            strLVSQLQuery = "SELECT TXT_WORKFLOW_ID,B.TXT_STATE_ID,TXT_STATE_DISPLAY_NAME,NUM_APRV_OPEN_SUPPRESS_STATE FROM CONFSYS.WORKFLOW_APPROVAL_OPEN_STATE A,CONFSYS.WORKFLOW_STATE_MASTER B WHERE TXT_WORKFLOW_ID (+) = '" & Replace(strLVWorkflowID, "'", "''") & "' AND A.TXT_STATE_ID (+) =B.TXT_STATE_ID AND TXT_STATE_DISPLAY_NAME IS NOT NULL AND B.TXT_STATE_NAME IN (" & cfQuotedSQLList(strLVInitStateIDs) & ")"
            StateDt = objDataObject.getSQLDataTable(strLVSQLQuery)

            If IsNothing(StateDt) = False Then
                Return StateDt
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into SQL string literals. Items already wrapped in single
    ''' quotes are unwrapped first, so they are not quoted twice. For example, "A, 'B', 'O''K'"
    ''' becomes "'A','B','O''K'". An empty input yields "''", a single empty literal.
    ''' </summary>
    Private Function cfQuotedSQLList(ByVal strLVList As String) As String
        Dim lstItems As New System.Collections.Generic.List(Of String)
        For Each strItem As String In strLVList.Split(","c)
            strItem = strItem.Trim()
            If strItem.Length >= 2 AndAlso strItem.StartsWith("'") AndAlso strItem.EndsWith("'") Then
                ' Inside an already-quoted item, doubled quotes are collapsed so that the
                ' re-escaping on the next step restores them exactly once.
                strItem = strItem.Substring(1, strItem.Length - 2).Replace("''", "'")
            End If
            lstItems.Add("'" & strItem.Replace("'", "''") & "'")
        Next
        Return String.Join(",", lstItems.ToArray())
    End Function

    ''' <summary>
    ''' Upserts one state's flag by deleting the existing row and inserting a new one inside one
    ''' transaction. Returns 1 on commit and 0 after rollback, with strLVErrMsg set when an error
    ''' message is available.
    ''' </summary>
    Public Function cfInsertStateApprovalSuppressOpenDetails(ByVal strLVWorkflowID As String, ByVal strLVStateID As String, ByVal strLVAppStatus As String, ByVal numLVInsertTransID As Decimal, ByVal dtLVInsertDate As String, ByRef strLVErrMsg As String) As Integer
        Dim strLVSQLQuery As String
        Try
            objDataObject.BeginTransaction()
            ' The delete runs on the same objDataObject and therefore inside this transaction. Its
            ' result is 1 unless it threw.
            If cfDeleteStateApprovalSuppressOpenDetails(strLVWorkflowID, strLVStateID, "") = 1 Then
                ' dtLVInsertDate must match DD/MM/YYYY HH24:MI:SS for TO_DATE. The modify
                ' transaction ID and modify date are written as empty strings.
                strLVSQLQuery = "INSERT INTO CONFSYS.WORKFLOW_APPROVAL_OPEN_STATE(TXT_WORKFLOW_ID,TXT_STATE_ID,NUM_APRV_OPEN_SUPPRESS_STATE,NUM_INSERT_TRANS_ID,NUM_MODIFY_TRANS_ID,DAT_INSERT_DATE,DAT_MODIFY_DATE)" &
                              " values('" & Replace(strLVWorkflowID, "'", "''") & "','" & Replace(strLVStateID, "'", "''") & "'," &
                              "'" & Replace(strLVAppStatus, "'", "''") & "'," & numLVInsertTransID & ",'',TO_DATE('" & Replace(dtLVInsertDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS'),'')"
                objDataObject.ExecuteSQL(strLVSQLQuery)
                If objDataObject.ErrorMessage <> "" Then
                    objDataObject.RollBackTransaction()
                    strLVErrMsg = objDataObject.ErrorMessage
                    Return 0
                Else
                    objDataObject.CommitTransaction()
                    Return 1
                End If
            Else
                objDataObject.RollBackTransaction()
                Return 0
            End If
        Catch ex As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Returns 1 whenever ExecuteSQL returns without throwing; it does not read
    ''' objDataObject.ErrorMessage. It joins any transaction the caller has open.
    ''' </summary>
    Public Function cfDeleteStateApprovalSuppressOpenDetails(ByVal strLVWorkflowID As String, ByVal strLVStateID As String, ByRef strLVErrMsg As String) As Integer
        Dim strLVSQLQuery As String
        Try
            strLVSQLQuery = "DELETE CONFSYS.WORKFLOW_APPROVAL_OPEN_STATE WHERE TXT_WORKFLOW_ID = '" & Replace(strLVWorkflowID, "'", "''") & "' AND TXT_STATE_ID='" & Replace(strLVStateID, "'", "''") & "'"
            objDataObject.ExecuteSQL(strLVSQLQuery)
            Return 1
        Catch ex As Exception
            strLVErrMsg = ex.Message
            Return 0
        End Try
    End Function

#End Region

End Class
