' Handles data access for workflow configuration: renaming and deleting workflow pages and
' components, keeping state dependency rules, reading product settings and proposal links, and
' storing grouping and notification mappings. Every write method follows one pattern. It opens a
' transaction on the shared objDataObject and runs one or more SQL statements, built by
' concatenation with single quotes doubled. It checks objDataObject.ErrorMessage after each
' statement, then either rolls back, copies the message into the ByRef error argument and returns
' 0, or commits and returns 1. Read methods return a DataTable, DataRow or scalar, and a caught
' exception comes back as Nothing, False, 0 or an empty string. The insert methods pass their date
' text to Oracle TO_DATE in DD/MM/YYYY HH24:MI:SS form.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports System.Web
Imports LoggingUtility
Imports System.Security.Cryptography
Imports translatorLib
Imports Datedll
Imports DbUtility.BusinessObjects
Imports ADODB

Partial Public Class DataAccessClass

#Region " WFMaster Related Public Functions "

    ''' <summary>
    ''' Renames the page attached to a state. A workflow ID of "0" selects the state-level mapping
    ''' in WORKFLOW_STATE_PAGE_MAP; any other ID limits the update to pages mapped for that workflow
    ''' in WORKFLOW_WF_STATE_PAGE_MAP. Every page parameter row found by the subquery gets the new
    ''' name, so one call can rename several rows.
    ''' </summary>
    Public Function cfUpdatePageName(ByVal strLVWorkflowID As String, ByVal strLVStateID As String, ByVal strLVPageName As String, ByRef strLVErrMsg As String) As Integer
        Try
            objDataObject.BeginTransaction()
            Dim strQuery As String
            If strLVWorkflowID = "0" Then
                strQuery = "update CONFSYS.WORKFLOW_PAGE_PARAM_MAP set TXT_PAGE_NAME = '" & Replace(strLVPageName, "'", "''") & "' where TXT_PAGE_PARAM_ID in (select TXT_PAGE_PARAM_ID from CONFSYS.WORKFLOW_STATE_PAGE_MAP where TXT_STATE_ID = '" & Replace(strLVStateID, "'", "''") & "')"
                objDataObject.ExecuteSQL(strQuery)
                ' ExecuteSQL reports failure through ErrorMessage rather than by throwing. Without
                ' this check the method would go on to commit and return 1 after a failed update.
                If objDataObject.ErrorMessage <> "" Then
                    objDataObject.RollBackTransaction()
                    strLVErrMsg = objDataObject.ErrorMessage
                    Return 0
                End If
            Else
                strQuery = "update CONFSYS.WORKFLOW_PAGE_PARAM_MAP set TXT_PAGE_NAME = '" & Replace(strLVPageName, "'", "''") & "' where TXT_PAGE_PARAM_ID in (select TXT_PAGE_PARAM_ID from CONFSYS.WORKFLOW_WF_STATE_PAGE_MAP where TXT_STATE_ID = '" & Replace(strLVStateID, "'", "''") & "' and TXT_WORKFLOW_ID = '" & Replace(strLVWorkflowID, "'", "''") & "')"
                objDataObject.ExecuteSQL(strQuery)
                If objDataObject.ErrorMessage <> "" Then
                    objDataObject.RollBackTransaction()
                    strLVErrMsg = objDataObject.ErrorMessage
                    Return 0
                End If
            End If
            objDataObject.CommitTransaction()
            Return 1
        Catch ex As Exception
            ' Exceptions raised while building or running the statement also roll back, so the
            ' transaction opened above is not left open on the shared data object.
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            Return 0
        End Try

    End Function

#End Region

#Region " DeletionFunctions "
    ''' <summary>
    ''' Removes a workflow component in three steps: the component row first, then its rows in the
    ''' state-level page map and in the workflow-specific page map. All three deletes share one
    ''' transaction, so a failure at any step undoes the earlier ones.
    ''' </summary>
    Public Function cfDeleteComponent(ByVal strLVCompID As String, ByRef strLVErrMsg As String) As Integer
        Try
            objDataObject.BeginTransaction()
            Dim strQuery As String
            strQuery = "delete CONFSYS.WORKFLOW_COMPONENT where TXT_WORKFLOW_COMP_ID = '" & Replace(strLVCompID, "'", "''") & "'"
            objDataObject.ExecuteSQL(strQuery)
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            strQuery = "delete CONFSYS.WORKFLOW_STATE_PAGE_MAP where TXT_WORKFLOW_COMP_ID = '" & Replace(strLVCompID, "'", "''") & "'"
            objDataObject.ExecuteSQL(strQuery)
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            strQuery = "delete CONFSYS.WORKFLOW_WF_STATE_PAGE_MAP where TXT_WORKFLOW_COMP_ID = '" & Replace(strLVCompID, "'", "''") & "'"
            objDataObject.ExecuteSQL(strQuery)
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
    ''' Uses the same three-step pattern as cfDeleteComponent, keyed on the page parameter ID. It
    ''' removes the page definition row and then every state and workflow-state mapping that points
    ''' to it, and commits them together or not at all.
    ''' </summary>
    Public Function cfDeletePage(ByVal strLVPageID As String, ByRef strLVErrMsg As String) As Integer
        Try
            objDataObject.BeginTransaction()
            Dim strQuery As String
            strQuery = "delete CONFSYS.WORKFLOW_PAGE_PARAM_MAP where TXT_PAGE_PARAM_ID = '" & Replace(strLVPageID, "'", "''") & "'"
            objDataObject.ExecuteSQL(strQuery)
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            strQuery = "delete CONFSYS.WORKFLOW_STATE_PAGE_MAP where TXT_PAGE_PARAM_ID = '" & Replace(strLVPageID, "'", "''") & "'"
            objDataObject.ExecuteSQL(strQuery)
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            strQuery = "delete CONFSYS.WORKFLOW_WF_STATE_PAGE_MAP where TXT_PAGE_PARAM_ID = '" & Replace(strLVPageID, "'", "''") & "'"
            objDataObject.ExecuteSQL(strQuery)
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
#End Region

    ''' <summary>
    ''' Lists the states that the given state depends on within one workflow. The inner join to
    ''' WORKFLOW_STATE_MASTER drops rules whose target state is missing from the master or has no
    ''' display name, so the result can hold fewer rows than the rule table.
    ''' </summary>
    Public Function cfGetDependentStateDataTable(ByVal strLVWorkflowID As String, ByVal strLVStateID As String) As DataTable

        Try
            Dim objLVDataTable As DataTable
            Dim strLVQuery As String
            strLVQuery = "select t1.TXT_STATE_ID,t1.TXT_STATE_DEPENDENCY_ID from CONFSYS.WORKFLOW_STATE_DEPENDENCY_RULE t1 inner join CONFSYS.WORKFLOW_STATE_MASTER t2 on t1.TXT_STATE_DEPENDENCY_ID = t2.TXT_STATE_ID where t2.TXT_STATE_DISPLAY_NAME is not null and t1.TXT_STATE_ID = '" & Replace(strLVStateID, "'", "''") & "' and t1.TXT_WORKFLOW_ID = '" & Replace(strLVWorkflowID, "'", "''") & "'"
            objLVDataTable = objDataObject.getSQLDataTable(strLVQuery)
            If Not IsNothing(objLVDataTable) Then
                Return objLVDataTable
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Adds one dependency rule (a state depending on another state within a workflow) with an
    ''' audit transaction ID and insert date. Unlike cfInsertGrouping, no existence check runs
    ''' before the insert, so the table itself decides how a repeated rule is handled.
    ''' </summary>
    Public Function cfInsertDependentState(ByVal strLVWorkflowID As String, ByVal strLVStateID As String, ByVal strLVDependentStateID As String, ByVal numLVInsertTransID As Decimal, ByVal dtLVInsertDate As String, ByRef strLVErrMsg As String) As Integer
        Try
            objDataObject.BeginTransaction()
            Dim strQuery As String
            ' The transaction ID is appended as a bare number. dtLVInsertDate must match the
            ' DD/MM/YYYY HH24:MI:SS mask, and text in another layout makes Oracle raise an error
            ' that ends in ErrorMessage or the Catch.
            strQuery = "insert into CONFSYS.WORKFLOW_STATE_DEPENDENCY_RULE(TXT_STATE_ID,TXT_STATE_DEPENDENCY_ID,TXT_WORKFLOW_ID,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE) values('" & Replace(strLVStateID, "'", "''") & "','" & Replace(strLVDependentStateID, "'", "''") & "','" & Replace(strLVWorkflowID, "'", "''") & "'," & numLVInsertTransID & ",TO_DATE('" & Replace(dtLVInsertDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS'))"
            objDataObject.ExecuteSQL(strQuery)

            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            Else
                objDataObject.CommitTransaction()
                Return 1
            End If
        Catch ex As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Matching on state, dependent state and workflow together removes only this one rule and
    ''' leaves the same state pair in other workflows intact.
    ''' </summary>
    Public Function cfDeleteDependentState(ByVal strLVWorkflowID As String, ByVal strLVStateID As String, ByVal strLVDependentStateID As String, ByRef strLVErrMsg As String) As Integer
        Try
            objDataObject.BeginTransaction()
            Dim strQuery As String
            strQuery = "delete CONFSYS.WORKFLOW_STATE_DEPENDENCY_RULE where TXT_STATE_ID ='" & Replace(strLVStateID, "'", "''") & "' and TXT_STATE_DEPENDENCY_ID = '" & Replace(strLVDependentStateID, "'", "''") & "' and TXT_WORKFLOW_ID = '" & Replace(strLVWorkflowID, "'", "''") & "'"
            objDataObject.ExecuteSQL(strQuery)
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            Else
                objDataObject.CommitTransaction()
                Return 1
            End If
        Catch ex As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Reads the node's default value for property 36 and treats it as a flag. UCase makes the test
    ''' case-insensitive, so "true", "True" and "TRUE" all give True. Any other text, a null value,
    ''' no row or an exception gives False.
    ''' </summary>
    Public Function cfIsMultiBlock(ByVal strLVProductIndex As String) As Boolean
        Try
            Dim strQuery As String
            Dim objLVDataRow As DataRow
            strQuery = "SELECT DEFVAL FROM CNFGTR_NODE_DTLS WHERE NODEINDX = '" & Replace(strLVProductIndex, "'", "''") & "' AND PROP_ID = 36"
            objLVDataRow = objDataObject.getSQLDataRow(strQuery)
            If Not IsNothing(objLVDataRow) Then
                If Not IsDBNull(objLVDataRow(0)) Then
                    If UCase(objLVDataRow(0)) = "TRUE" Then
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
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Looks up the DECLARATION_MODE parameter for the product code mapped to this product index
    ''' and converts it to an integer, so a stored "2" gives 2. Non-numeric text makes
    ''' Convert.ToInt32 throw, and the Catch turns that into 0, so 0 covers a missing row, a null
    ''' value and unreadable data alike.
    ''' </summary>
    Public Function cfProductDeclMode(ByVal strLVProductIndex As String) As Integer
        Try
            Dim strQuery As String
            Dim objLVDataRow As DataRow
            strQuery = "SELECT A.TXT_PARAM_VALUE FROM CNFGTR_PRODUCT_GENERAL_PARAMS A "
            strQuery += "INNER JOIN UW_INDEX_CODE_MAP B ON A.TXT_PRODUCT_CODE = B.PRODCODE "
            strQuery += "WHERE B.PRODINDEX = '" & Replace(strLVProductIndex, "'", "''") & "' "
            strQuery += "AND TXT_PARAM_KEY = 'DECLARATION_MODE'"
            objLVDataRow = objDataObject.getSQLDataRow(strQuery)
            If Not IsNothing(objLVDataRow) Then
                If Not IsDBNull(objLVDataRow(0)) Then
                    Return Convert.ToInt32(objLVDataRow(0))
                Else
                    Return 0
                End If
            Else
                Return 0
            End If
        Catch ex As Exception
            Return 0
        End Try
    End Function
    ''' <summary>
    ''' Finds the reference number that comes just before the given one on the same policy. The
    ''' subquery resolves the policy of the given reference through a transaction with ACTIVE_FLAG
    ''' 'A'. The outer query takes that policy's lower reference numbers in descending order, so the
    ''' top row is the nearest earlier one. Returns an empty string when there is none or on any
    ''' error.
    ''' </summary>
    Public Function cfGetPreviusReferenceNo(ByVal strLVReferenceNo As String) As String
        Try
            Dim strQuery As String
            Dim objLVDataRow As DataRow
            strQuery = "SELECT T.NUM_REFERENCE_NUMBER FROM GEN_PROP_INFORMATION_TAB T "
            strQuery += "WHERE T.NUM_POLCIY_NO = (SELECT NUM_POLCIY_NO FROM GEN_PROP_INFORMATION_TAB INNER JOIN CNFGTR_D_ALL_TRANSACTIONS ON NUM_REFERENCE_NUMBER = TRANS_ID WHERE NUM_REFERENCE_NUMBER= :strLVReferenceNo AND ACTIVE_FLAG='A') "
            strQuery += "AND T.NUM_REFERENCE_NUMBER < :strLVReferenceNo ORDER BY T.NUM_REFERENCE_NUMBER DESC"
            ' The reference is bound as an Oracle parameter typed VarChar rather than spliced into
            ' the query text.
            Dim oparam(0) As OracleParameter
            oparam(0) = New OracleParameter(":strLVReferenceNo", OracleType.VarChar)
            oparam(0).Value = strLVReferenceNo
            objLVDataRow = objDataObject.GetSQLDataRowWithParam(strQuery, oparam)

            If Not IsNothing(objLVDataRow) Then
                If Not IsDBNull(objLVDataRow(0)) Then
                    Return Convert.ToString(objLVDataRow(0))
                Else
                    Return ""
                End If
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Returns the proposal details for a workflow transaction: reference number and date, other
    ''' state info, other info, product index and deal ID. They come from the link mapping whose
    ''' state is flagged TXT_THRU_PROD_CONFIG = 1. Returns Nothing when no row matches or any query
    ''' fails.
    ''' </summary>
    Public Function cfGetWorkflowPropDetails(ByVal strLVLINKGUID As String, ByVal strLVUserRole As String) As DataRow
        Try
            Dim strQuery As String
            Dim objLVDataRow As DataRow

            ' Finds the group of the user recorded on the workflow transaction, which is then
            ' compared with the caller's role.
            strQuery = "SELECT t4.grpid FROM ins.workflow_transaction t3,confsys.cnfgtr_grp_user t4 WHERE t3.txt_user_id=t4.userid AND t3.TXT_WF_TRANS_ID = '" & Replace(strLVLINKGUID, "'", "''") & "'"
            objLVDataRow = objDataObject.getSQLDataRow(strQuery)
            If Not IsNothing(objLVDataRow) Then
                If Not IsDBNull(objLVDataRow(0)) AndAlso Not objLVDataRow(0).ToString().Trim() = "" Then
                    Dim strGroupID As String = objLVDataRow(0).ToString()
                    If Not strGroupID = strLVUserRole Then
                        ' Reads the notification group list for this workflow's product-config
                        ' state, restricted to TXT_STATE_OWNER 0. The state subquery must yield a
                        ' single row; if several states carry the flag, Oracle raises an error and
                        ' the Catch returns Nothing.
                        strQuery = "SELECT TXT_NOTIFI_GRP_ID FROM CONFSYS.WORKFLOW_NOTIFICATION_CONFIG WHERE TXT_WORKFLOW_ID=(SELECT TXT_WORKFLOW_ID FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WF_TRANS_ID='" & Replace(strLVLINKGUID, "'", "''") & "') AND TXT_STATE_ID=(SELECT TXT_STATE_ID FROM CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_THRU_PROD_CONFIG=1) AND TXT_STATE_OWNER=0"
                        objLVDataRow = objDataObject.getSQLDataRow(strQuery)
                        If Not IsNothing(objLVDataRow) Then
                            If Not IsDBNull(objLVDataRow(0)) Then
                                ' Wrapping both the list and the role in commas matches whole
                                ' entries only. For the list "G1,G12" and the role "G1",
                                ' ",G1,G12," contains ",G1,"; the role "G" gives ",G,", which is
                                ' not found.
                                If ("," & objLVDataRow(0).ToString & ",").Contains("," & strLVUserRole & ",") Then
                                    strLVUserRole = strGroupID
                                End If
                            End If
                        End If
                    End If
                End If
            End If

            ' The joins require the transaction's user to have a row in CNFGTR_GRP_USER, so a
            ' transaction whose user has no group row returns Nothing. The state filter keeps only
            ' link rows in a state flagged TXT_THRU_PROD_CONFIG = 1.
            strQuery = "SELECT T2.NUM_REFERENCE_NUMBER,T2.DAT_REFERENCE_DATE,T1.TXT_OTHER_STATE_INFO,T1.TXT_OTHER_INFO,T2.TXT_PRODUCT_INDEX,T2.TXT_DEAL_ID"
            strQuery &= " FROM workflow_linkid_mapping T1,GEN_PROP_INFORMATION_TAB T2,INS.WORKFLOW_TRANSACTION T3,CONFSYS.CNFGTR_GRP_USER T4"
            strQuery &= " WHERE T1.TXT_LINK_ID = T2.NUM_REFERENCE_NUMBER"
            strQuery &= " AND T1.TXT_WORKFLOW_GUID = T3.TXT_WF_TRANS_ID AND T3.TXT_USER_ID = T4.USERID "
            strQuery &= " AND T1.TXT_LINK_ID_STATE IN (SELECT txt_state_id FROM workflow_state_master"
            strQuery &= " WHERE txt_thru_prod_config = 1) AND T1.TXT_WORKFLOW_GUID = '" & Replace(strLVLINKGUID, "'", "''") & "'"
            objLVDataRow = objDataObject.getSQLDataRow(strQuery)
            If Not IsNothing(objLVDataRow) Then
                Return objLVDataRow
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#Region " Grouping "
    ''' <summary>
    ''' Lists every group-to-workflow mapping with readable names. The LOB caption comes from
    ''' cnfgtr_dir_mstr, limited to nodes mapped to module 'M000004', along with the process and
    ''' workflow names. The joins leave out mappings whose LOB, process or workflow has no match,
    ''' and the rows are sorted by group, caption, process and workflow name.
    ''' </summary>
    Public Function cfGetGroupDetailsDataTable() As DataTable
        Try
            Dim objLVDataTable As DataTable
            Dim strLVQuery As String
            strLVQuery = "select t1.*,t2.dircaption,t3.TXT_PROCESS_NAME,t4.TXT_WORKFLOW_NAME from CONFSYS.WORKFLOW_LOB_GRP_WORKFLOW_MAP t1,(Select dirindx,dircaption from cnfgtr_dir_mstr where dirindx in(select nodeindx from cnfgtr_mod_node_map where modindx='M000004')) t2,CONFSYS.WORKFLOW_PROCESS_MASTER t3,CONFSYS.WORKFLOW_MASTER t4 where t1.TXTLOB_ID = t2.dirindx and t1.TXT_PROCESS_ID = t3.TXT_PROCESS_ID and t1.TXT_WORKFLOW_ID = t4.TXT_WORKFLOW_ID order by TXT_GRP_ID,DIRCAPTION,TXT_PROCESS_NAME,TXT_WORKFLOW_NAME"
            objLVDataTable = objDataObject.getSQLDataTable(strLVQuery)
            If Not IsNothing(objLVDataTable) Then
                Return objLVDataTable
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Maps a group, LOB and process to a workflow. The existence check keys on group, LOB and
    ''' process only, so a second call for the same three values is refused with "This combination
    ''' is already exists", even when it names a different workflow.
    ''' </summary>
    Public Function cfInsertGrouping(ByVal strLVGroupID As String, ByVal strLVLOBID As String, ByVal strLVProcessID As String, _
                                             ByVal strLVWorkflowID As String, ByVal numLVInsertTransID As Decimal, _
                                             ByVal dtLVInsertDate As String, ByRef strLVErrMsg As String) As Integer
        Try
            objDataObject.BeginTransaction()
            Dim strQuery As String
            Dim objLVDataRow As DataRow
            ' The count runs inside the transaction, so the check and the insert belong together.
            ' An aggregate count always returns one row, so a missing row means the query failed,
            ' which is reported as "Error in Group selection".
            strQuery = "select count(1) CNT from CONFSYS.WORKFLOW_LOB_GRP_WORKFLOW_MAP where TXT_GRP_ID ='" & Replace(strLVGroupID, "'", "''") & "' and TXTLOB_ID = '" & Replace(strLVLOBID, "'", "''") & "' and TXT_PROCESS_ID ='" & Replace(strLVProcessID, "'", "''") & "'"
            objLVDataRow = objDataObject.getSQLDataRow(strQuery)
            If Not IsNothing(objLVDataRow) Then
                If objLVDataRow("CNT") = 0 Then
                    strQuery = "insert into CONFSYS.WORKFLOW_LOB_GRP_WORKFLOW_MAP (TXT_GRP_ID,TXTLOB_ID,TXT_PROCESS_ID,TXT_WORKFLOW_ID,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE) values('" & Replace(strLVGroupID, "'", "''") & "','" & Replace(strLVLOBID, "'", "''") & "','" & Replace(strLVProcessID, "'", "''") & "','" & Replace(strLVWorkflowID, "'", "''") & "'," & numLVInsertTransID & ",TO_DATE('" & Replace(dtLVInsertDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS'))"
                    objDataObject.ExecuteSQL(strQuery)
                    If objDataObject.ErrorMessage <> "" Then
                        objDataObject.RollBackTransaction()
                        strLVErrMsg = objDataObject.ErrorMessage
                        Return 0
                    End If
                Else
                    ' Rolling back on the duplicate path closes the transaction opened above, even
                    ' though nothing was written.
                    objDataObject.RollBackTransaction()
                    strLVErrMsg = "This combination is already exists"
                    Return 0
                End If
            Else
                objDataObject.RollBackTransaction()
                strLVErrMsg = "Error in Group selection"
                Return 0
            End If
            ' The commit is reached only after a successful insert; every other path has already
            ' returned 0.
            objDataObject.CommitTransaction()
            Return 1
        Catch ex As Exception
            objDataObject.RollBackTransaction()
            strLVErrMsg = ex.Message
            Return 0
        End Try
    End Function

#End Region
#Region " Notification "
    ''' <summary>
    ''' Lists every notification configuration with its workflow name and state display name,
    ''' ordered by workflow name and then state name. The inner joins leave out configurations whose
    ''' workflow or state is missing from the master tables.
    ''' </summary>
    Public Function cfGetNotificationDetailsDataTable() As DataTable
        Dim objLVDataTable As DataTable = Nothing
        Try
            Dim strLVQuery As String
            strLVQuery = "SELECT t1.txt_workflow_id,t4.txt_workflow_name,t1.txt_state_id,t2.TXT_STATE_DISPLAY_NAME,t1.txt_notifi_grp_id,t1.TXT_NOTIFI_MSG,t1.TXT_EMAIL_MSG,t1.TXT_SMS_MSG,t1.TXT_BACK_NOTIF_REQD,t1.TXT_STATE_OWNER FROM confsys.workflow_notification_config t1,confsys.workflow_state_master t2,confsys.workflow_master t4 where t1.txt_workflow_id = t4.txt_workflow_id and t1.TXT_STATE_ID=t2.TXT_STATE_ID ORDER BY t4.txt_workflow_name, t2.txt_state_display_name"
            objLVDataTable = objDataObject.getSQLDataTable(strLVQuery)
            If Not IsNothing(objLVDataTable) Then
                Return objLVDataTable
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    ''' <summary>
    ''' Adds one notification configuration for a workflow state. The existence check keys on state,
    ''' workflow and state owner, so a state can hold one row per owner value (for example owner 0
    ''' and owner 1) whatever its notification group. cfGetWorkflowPropDetails reads the group list
    ''' from the owner-0 row.
    ''' </summary>
    Public Function cfInsertNotification(ByVal strNOTIFIGRPID As String, ByVal strSTATEID As String, ByVal strWORKFLOWID As String, _
                                             ByVal strNOTIFIMSG As String, ByVal strEMAILMSG As String, _
                                             ByVal strSMSMSG As String, ByVal strWFNotifReq As String, ByVal strStateOwner As String, _
                                             ByVal numLVInsertTransID As Decimal, _
                                             ByVal dtLVInsertDate As String, ByRef strLVErrMsg As String) As Integer
        Try
            objDataObject.BeginTransaction()
            Dim strQuery As String
            Dim objLVDataRow As DataRow
            strQuery = "select count(1) CNT from CONFSYS.WORKFLOW_NOTIFICATION_CONFIG where TXT_STATE_ID = '" & Replace(strSTATEID, "'", "''") & "' and TXT_WORKFLOW_ID ='" & Replace(strWORKFLOWID, "'", "''") & "' and TXT_STATE_OWNER='" & Replace(strStateOwner, "'", "''") & "'"
            objLVDataRow = objDataObject.getSQLDataRow(strQuery)
            If Not IsNothing(objLVDataRow) Then
                If objLVDataRow("CNT") = 0 Then
                    strQuery = "insert into CONFSYS.WORKFLOW_NOTIFICATION_CONFIG (TXT_NOTIFI_GRP_ID,TXT_STATE_ID,TXT_WORKFLOW_ID,TXT_NOTIFI_MSG,TXT_EMAIL_MSG,TXT_SMS_MSG,TXT_BACK_NOTIF_REQD,TXT_STATE_OWNER,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE) values('" & Replace(strNOTIFIGRPID, "'", "''") & "','" & Replace(strSTATEID, "'", "''") & "','" & Replace(strWORKFLOWID, "'", "''") & "','" & Replace(strNOTIFIMSG, "'", "''") & "','" & Replace(strEMAILMSG, "'", "''") & "','" & Replace(strSMSMSG, "'", "''") & "','" & Replace(strWFNotifReq, "'", "''") & "','" & Replace(strStateOwner, "'", "''") & "'," & numLVInsertTransID & ",TO_DATE('" & Replace(dtLVInsertDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS'))"
                    objDataObject.ExecuteSQL(strQuery)
                    If objDataObject.ErrorMessage <> "" Then
                        objDataObject.RollBackTransaction()
                        strLVErrMsg = objDataObject.ErrorMessage
                        Return 0
                    End If
                Else
                    objDataObject.RollBackTransaction()
                    strLVErrMsg = "This combination is already exists"
                    Return 0
                End If
            Else
                objDataObject.RollBackTransaction()
                ' Uses the same wording as cfInsertGrouping; here it means the count query on the
                ' notification table returned no row.
                strLVErrMsg = "Error in Group selection"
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

#End Region

End Class
