Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports System.Web
Partial Public Class DataAccessClass

#Region "Routine for Fetching the Data For Rule Invocation"

#Region "Search By Transaction ID"
    ''' <summary>
    ''' Returns each matching workflow transaction ID with its linked state's display name and
    ''' insert date, newest first. A row is kept only when the transaction's LOB, process flow and
    ''' workflow are mapped to the group built from strLVUserRole, and its GUID is in the list from
    ''' strSqlCondition. A null table or any exception gives Nothing, so callers must test for
    ''' Nothing rather than for an empty table.
    ''' </summary>
    Public Function cfGetSearchedDataRowByTransactionID(ByVal strSqlCondition As String, ByVal strLVStateID As String, ByVal strLVLOBID As String, ByVal strLVProcessFlowID As String, ByVal strLVUserRole As String) As DataTable
        Dim strSqlString As String = String.Empty
        Dim ds As Data.DataTable
        Try
            strSqlString = "SELECT DISTINCT A.TXT_WF_TRANS_ID,B.TXT_STATE_DISPLAY_NAME ,A.DAT_INSERT_DATE "
            strSqlString = strSqlString & "FROM WORKFLOW_TRANSACTION A,WORKFLOW_STATE_MASTER B,WORKFLOW_LINKID_MAPPING_OTHER C, CONFSYS.CNFGTR_GRP_USER E,workflow_lob_grp_workflow_map w"
            ' LOB and process flow go in as the bind variables :LOBID and :PROCESSFLOWID. The role
            ' and the GUID list are built into the text through BuildQuotedInList.
            strSqlString = strSqlString & " WHERE(C.TXT_WORKFLOW_GUID =A.TXT_WF_TRANS_ID) AND C.TXT_LINK_ID_STATE = B.TXT_STATE_ID AND A.TXT_LOB_ID=:LOBID AND A.TXT_PROCESSFLOW_ID=:PROCESSFLOWID "
            ' DISTINCT is needed because each transaction can join several
            ' WORKFLOW_LINKID_MAPPING_OTHER rows and several CNFGTR_GRP_USER rows for its user.
            ' Without it the same GUID, state and date would repeat.
            strSqlString = strSqlString & "AND A.TXT_USER_ID = E.USERID AND w.txt_process_id=A.TXT_PROCESSFLOW_ID And w.txtlob_id=A.Txt_Lob_Id And w.txt_workflow_id = a.txt_workflow_id And w.txt_grp_id = " & BuildQuotedInList(strLVUserRole) & " AND C.TXT_WORKFLOW_GUID IN (" & BuildQuotedInList(strSqlCondition) & ") ORDER BY A.DAT_INSERT_DATE DESC"
            ' The name/value pairs are handed to the getSQLDataTable overload that binds them to
            ' the placeholders of the same names.
            Dim lstParams As New System.Collections.Generic.List(Of KeyValuePair(Of String, String))
            lstParams.Add(New KeyValuePair(Of String, String)(":LOBID", strLVLOBID))
            lstParams.Add(New KeyValuePair(Of String, String)(":PROCESSFLOWID", strLVProcessFlowID))
            ds = objDataObject.getSQLDataTable(strSqlString, lstParams)
            If Not IsNothing(ds) Then
                Return ds
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally
        End Try

    End Function
#End Region

#End Region

#Region "Routine Code for Deleting Additional Linking Data"

    ''' <summary>
    ''' Deletes the WORKFLOW_STATE_OTHER_LINK row whose numeric LINK_ID matches. Only exceptions set
    ''' errorText, and any failure reported through objDataObject.ErrorMessage is not copied here.
    ''' </summary>
    Public Sub cfDeleteAdditionalSearchName(ByVal strLinkID As String, ByRef errorText As String)
        Try
            ' Convert.ToInt32 puts the ID in as a number: "12" gives "LINK_ID=12", and Nothing
            ' converts to 0. "abc", "" or "3000000000" throw instead, and the Catch sends that
            ' message to errorText.
            Dim strSqlString As String = "DELETE FROM CONFSYS.WORKFLOW_STATE_OTHER_LINK WHERE LINK_ID=" & Convert.ToInt32(strLinkID) & ""
            objDataObject.ExecuteSQL(strSqlString)
        Catch ex As Exception
            'In case of Unhandled Exception will be handled on UI
            'Set the Error Message for displaying the same to the User
            errorText = ex.Message
        End Try
    End Sub

#End Region

#Region "Fetch API for workflow link screen"

    ''' <summary>
    ''' Finds the workflow GUID linked to a link ID in a given state. The match is limited to
    ''' transactions whose user is in the role's group and whose workflow has the given name. No row
    ''' or an exception gives "".
    ''' </summary>
    Public Function cfGetWorkFlowIDByAdditionalLinkIDForFetch(ByVal strLVLinkID As String, ByVal strLVStateID As String, ByVal strLVWorkFlowName As String, ByVal strLVUserRole As String) As String
        Try
            Dim updcommand As String
            Dim ds As System.Data.DataRow
            Try
                updcommand = "SELECT a.TXT_WORKFLOW_GUID FROM INS.WORKFLOW_LINKID_MAPPING_OTHER a,INS.WORKFLOW_TRANSACTION b,CONFSYS.CNFGTR_GRP_USER c WHERE a.TXT_WORKFLOW_GUID=b.TXT_WF_TRANS_ID AND TXT_LINK_ID=:LINKID AND TXT_LINK_ID_STATE=:STATEID"
                updcommand += " AND b.TXT_USER_ID = c.USERID AND c.GRPID = :USERROLE"
                ' The "=" subquery allows only one WORKFLOW_MASTER row for the name. A duplicate
                ' name raises an Oracle error, and the inner Catch turns that into "".
                updcommand += " AND b.TXT_WORKFLOW_ID=(Select TXT_WORKFLOW_ID From CONFSYS.WORKFLOW_MASTER Where TXT_WORKFLOW_NAME=:WORKFLOWNAME)"
                ' All four values are bound as OracleParameter by the same names used in the text.
                Dim oParams As OracleParameter() = {New OracleParameter(":LINKID", strLVLinkID), New OracleParameter(":STATEID", strLVStateID), New OracleParameter(":USERROLE", strLVUserRole), New OracleParameter(":WORKFLOWNAME", strLVWorkFlowName)}
                ds = objDataObject.GetSQLDataRowWithParam(updcommand, oParams)
                If Not IsNothing(ds) Then
                    ' Only the first column of the row is read. A DBNull GUID becomes "" through
                    ' ToString.
                    Return ds(0).ToString()
                Else
                    Return ""
                End If
            Catch ex As Exception
                Return ""
            End Try
        Finally
        End Try
    End Function

#End Region

#Region "Methods for Special Dependency Rule Card Screen"
    ''' <summary>
    ''' Rewrites one WORKFLOW_SPECIAL_DEP_RULE row, chosen by ruleID, inside a transaction.
    ''' boolLVIsRepeat only decides whether TXT_ON_COMPLETED is '1' or '0'. The two UPDATE texts are
    ''' otherwise the same, so an edit to one must be copied to the other. DAT_MODIFY_DATE comes
    ''' from SYSDATE on the server.
    ''' </summary>
    Public Sub cfUpdateSpecialDependentState(ByVal ruleID As String, ByVal strLVWorkflowID As String, ByVal strLVStateID As String, ByVal strLVDependentStateID As String, ByVal boolLVIsRepeat As Boolean, ByVal strLVParamName As String, ByVal strLVOperator As String, ByVal strLVParamValue As String, ByVal strLVDataType As String, ByVal boolLVDisablePermanent As Boolean, ByVal numLVInsertTransID As Decimal, ByVal dtLVInsertDate As String, ByRef strLVErrMsg As String)
        Dim strSqlString As String = String.Empty
        Dim intLVDisablePermanent As Integer
        ' BeginTransaction runs before the Try, so an exception it raises reaches the caller with
        ' no rollback attempted.
        objDataObject.BeginTransaction()

        Try
            ' The flag is stored as 1 or 0 and bound as the text "1" or "0".
            If boolLVDisablePermanent = True Then
                intLVDisablePermanent = 1
            Else
                intLVDisablePermanent = 0
            End If
            If boolLVIsRepeat = True Then
                strSqlString = "UPDATE CONFSYS.WORKFLOW_SPECIAL_DEP_RULE SET TXT_STATE_ID = :STATEID,TXT_DISBL_STATE_DEP_ID = :DEPSTATEID, TXT_WORKFLOW_ID = :WORKFLOWID,TXT_ON_COMPLETED = '1',TXT_PARAM_NAME=:PARAMNAME,TXT_OPERATOR=:OPERATOR,TXT_PARAM_VALUE=:PARAMVALUE,TXT_DATATYPE=:DATATYPE,TXT_DISBL_PERMANENTLY = :DISABLEPERMANENT,NUM_INSERT_TRANS_ID=:INSERTTRANSID,DAT_MODIFY_DATE=TO_DATE(TO_CHAR(SYSDATE, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am') WHERE SPECIAL_DEP_RULE_ID=:RULEID"
            Else
                strSqlString = "UPDATE CONFSYS.WORKFLOW_SPECIAL_DEP_RULE SET TXT_STATE_ID = :STATEID,TXT_DISBL_STATE_DEP_ID = :DEPSTATEID, TXT_WORKFLOW_ID = :WORKFLOWID,TXT_ON_COMPLETED = '0',TXT_PARAM_NAME=:PARAMNAME,TXT_OPERATOR=:OPERATOR,TXT_PARAM_VALUE=:PARAMVALUE,TXT_DATATYPE=:DATATYPE,TXT_DISBL_PERMANENTLY = :DISABLEPERMANENT,NUM_INSERT_TRANS_ID=:INSERTTRANSID,DAT_MODIFY_DATE=TO_DATE(TO_CHAR(SYSDATE, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am') WHERE SPECIAL_DEP_RULE_ID=:RULEID"
            End If
            Dim oParams As OracleParameter() = {New OracleParameter(":STATEID", strLVStateID), New OracleParameter(":DEPSTATEID", strLVDependentStateID), New OracleParameter(":WORKFLOWID", strLVWorkflowID), New OracleParameter(":PARAMNAME", strLVParamName), New OracleParameter(":OPERATOR", strLVOperator), New OracleParameter(":PARAMVALUE", strLVParamValue), New OracleParameter(":DATATYPE", strLVDataType), New OracleParameter(":DISABLEPERMANENT", intLVDisablePermanent.ToString()), New OracleParameter(":INSERTTRANSID", numLVInsertTransID), New OracleParameter(":RULEID", ruleID)}
            objDataObject.ExecuteSQL(strSqlString, oParams)

            ' ExecuteSQL reports database errors through ErrorMessage rather than by throwing, so
            ' the message is checked here and copied to strLVErrMsg.
            If (objDataObject.ErrorMessage = "") Then
            Else
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
            End If
            objDataObject.CommitTransaction()

        Catch ex As Exception
            ' When an exception lands here, strLVErrMsg keeps whatever value the caller passed in.
            objDataObject.RollBackTransaction()
        End Try

    End Sub
    '############### End code for General  Rule Card Functionality #################
    '################ Start code for Special Rule Card Functionality################

    Public Sub cfInsertSpecialDependencyRuleMapping(ByVal mapVal1 As String, ByVal mapVal2 As String, ByVal mappingOpt As String, ByVal mappingMsg As String, ByRef errMsg As String)
        Dim strSqlString As String = String.Empty
        Try

            ' TXT_MAPPING_ID is taken from SEQ_WORKFLOW_SPECIAL_RULE_MAP.NEXTVAL, so every call
            ' adds a new row, even for a pair already stored. getRuleMappingTable can count an
            ' existing pair before this is called.
            strSqlString = "INSERT INTO CONFSYS.WORKFLOW_SPECIAL_RULE_MAPPING(TXT_MAPPING_ID,TXT_DEPENDENT_ID1,TXT_DEPENDENT_ID2,TXT_OPERATOR,TXT_MAPPING_DISPLAY_MSG,DAT_INSERT_DATE) VALUES (CONFSYS.SEQ_WORKFLOW_SPECIAL_RULE_MAP.NEXTVAL,:MAPVAL1,:MAPVAL2,:MAPPINGOPT,:MAPPINGMSG,TO_DATE(TO_CHAR(SYSDATE, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am'))"
            Dim oParams As OracleParameter() = {New OracleParameter(":MAPVAL1", mapVal1), New OracleParameter(":MAPVAL2", mapVal2), New OracleParameter(":MAPPINGOPT", mappingOpt), New OracleParameter(":MAPPINGMSG", mappingMsg)}
            ' Only a thrown exception fills errMsg. An error reported through
            ' objDataObject.ErrorMessage leaves it unchanged.
            objDataObject.ExecuteSQL(strSqlString, oParams)
        Catch ex As Exception
            'In case of Unhandled Exception will be handled on UI
            'Set the Error Message for displaying the same to the User
            errMsg = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Removes every mapping in which the given rule ID appears on either side, so deleting rule 7
    ''' also drops the mappings (7,9) and (3,7).
    ''' </summary>
    Public Sub cfDeleteSpecialDependencyRuleMappingByID(ByVal maxId As String, ByRef errMsg As String)
        Dim strSqlString As String = String.Empty
        Try

            strSqlString = "delete CONFSYS.WORKFLOW_SPECIAL_RULE_MAPPING where TXT_DEPENDENT_ID1=:MAXID or TXT_DEPENDENT_ID2=:MAXID "
            ' A single :MAXID parameter fills both placeholders, because OracleClient binds
            ' parameters by name and not by position.
            objDataObject.ExecuteSQL(strSqlString, New OracleParameter() {New OracleParameter(":MAXID", maxId)})

        Catch ex As Exception
            'In case of Unhandled Exception will be handled on UI
            'Set the Error Message for displaying the same to the User
            errMsg = ex.Message
        End Try
    End Sub

    ''' <summary>
    ''' Returns the display messages of mappings whose two rule IDs both belong to this state and
    ''' workflow. Each of those rules must point at a dependent state that has a display name. Null
    ''' or an exception gives Nothing.
    ''' </summary>
    Public Function cfGetSpecialDependentMappingMessage(ByVal lvWorkFlowID As String, ByVal lvStateID As String) As DataTable
        Dim strSqlString As String = String.Empty
        Dim ds As Data.DataTable
        Try

            strSqlString = "SELECT TXT_MAPPING_DISPLAY_MSG FROM CONFSYS.WORKFLOW_SPECIAL_RULE_MAPPING WHERE TXT_DEPENDENT_ID1 IN (select t1.SPECIAL_DEP_RULE_ID from CONFSYS.WORKFLOW_SPECIAL_DEP_RULE t1 inner join CONFSYS.WORKFLOW_STATE_MASTER t2 on t1.TXT_DISBL_STATE_DEP_ID = t2.TXT_STATE_ID where t2.TXT_STATE_DISPLAY_NAME is not null and t1.TXT_STATE_ID = :STATEID and t1.TXT_WORKFLOW_ID = :WORKFLOWID)"
            strSqlString = strSqlString & "AND TXT_DEPENDENT_ID2 IN (select t1.SPECIAL_DEP_RULE_ID from CONFSYS.WORKFLOW_SPECIAL_DEP_RULE t1 inner join CONFSYS.WORKFLOW_STATE_MASTER t2 on t1.TXT_DISBL_STATE_DEP_ID = t2.TXT_STATE_ID where t2.TXT_STATE_DISPLAY_NAME is not null and t1.TXT_STATE_ID = :STATEID and t1.TXT_WORKFLOW_ID = :WORKFLOWID)"
            ' :STATEID and :WORKFLOWID each appear twice in the text, and one bound value per name
            ' fills both places.
            Dim lstParams As New System.Collections.Generic.List(Of KeyValuePair(Of String, String))
            lstParams.Add(New KeyValuePair(Of String, String)(":STATEID", lvStateID))
            lstParams.Add(New KeyValuePair(Of String, String)(":WORKFLOWID", lvWorkFlowID))
            ds = objDataObject.getSQLDataTable(strSqlString, lstParams)
            If Not IsNothing(ds) Then
                Return ds
            Else
                Return Nothing
            End If
        Catch ex As Exception
            'In case of Unhandled Exception will be handled on UI
            'Set the Error Message for displaying the same to the User
            Return Nothing
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Returns a one-row table with the count of mappings for the ordered pair. The pair (5,7) does
    ''' not match a stored (7,5). A non-numeric or overflowing ID makes Convert.ToInt32 throw, and
    ''' the result is then Nothing.
    ''' </summary>
    Public Function getRuleMappingTable(ByVal strLVRuleID1 As String, ByVal strLVRuleID2 As String) As DataTable
        Dim strSqlString As String = String.Empty
        Dim ds As Data.DataTable
        Try

            strSqlString = "SELECT COUNT(*) FROM CONFSYS.WORKFLOW_SPECIAL_RULE_MAPPING WHERE TXT_DEPENDENT_ID1=" & Convert.ToInt32(strLVRuleID1) & " AND TXT_DEPENDENT_ID2 =" & Convert.ToInt32(strLVRuleID2) & ""
            ds = objDataObject.getSQLDataTable(strSqlString)
            If Not IsNothing(ds) Then
                Return ds
            Else
                Return Nothing
            End If
        Catch ex As Exception
            'In case of Unhandled Exception will be handled on UI
            'Set the Error Message for displaying the same to the User
            Return Nothing
        Finally
        End Try

    End Function
    ''' <summary>
    ''' Returns every stored dependent-ID pair with no filter. After an exception the Catch falls
    ''' through to the end of the function, so VB returns its default of Nothing.
    ''' </summary>
    Public Function GetRuleID() As DataTable
        Dim strSqlstring As String = String.Empty
        Dim ds As Data.DataTable
        Try
            strSqlstring = "select TXT_DEPENDENT_ID1,TXT_DEPENDENT_ID2 from confsys.WORKFLOW_SPECIAL_RULE_MAPPING"
            ds = objDataObject.getSQLDataTable(strSqlstring)
            If Not IsNothing(ds) Then
                Return ds
            Else
                Return Nothing
            End If
        Catch ex As Exception

        End Try

    End Function

    'Function for Is approved and modify

    Function getWorkflowApprovalStatus(ByVal GroupID As String, ByVal Userid As String, ByVal ProposalNo As String) As String
        Dim outputparam As New ArrayList()
        Try
            ' In VB the 3 is the upper bound, so this array has four slots, indexes 0 to 3.
            Dim Param As OracleParameter() = New OracleParameter(3) {}
            Param(0) = New OracleParameter("i_Grpid", OracleType.VarChar, 100)
            Param(1) = New OracleParameter("i_Userid", OracleType.VarChar, 100)
            Param(2) = New OracleParameter("i_Proposalid", OracleType.Number, 50)
            ' RetVal is marked ReturnValue, so INS.CNFGTR_ISAPPROVEDANDMODIFY is called as a
            ' database function whose result is read back through this slot.
            Param(3) = New OracleParameter("RetVal", OracleType.Number, 50)
            Param(0).Value = GroupID
            Param(1).Value = Userid
            Param(2).Value = ProposalNo
            Param(3).Direction = ParameterDirection.ReturnValue
            outputparam = objDataObject.getProcArrayList("INS.CNFGTR_ISAPPROVEDANDMODIFY", Param)
            ' The first item of the list from getProcArrayList is taken as the result. An empty
            ' list makes outputparam(0) throw, which the empty Catch absorbs. Nothing is then
            ' returned, the same as for a reported error.
            If objDataObject.ErrorMessage = String.Empty AndAlso Not IsNothing(outputparam) AndAlso Not IsNothing(outputparam(0)) Then
                Return Convert.ToString(outputparam(0))
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' True only when the first FORWARDOPTION row's value, upper-cased, is "TRUE", so "true" and
    ''' "True" both count. Exit Function and Return Nothing both give the Boolean default of False,
    ''' and so do no row, a null table and an exception.
    ''' </summary>
    Function getWorkFlowApprovalParameter() As Boolean
        Dim strsql As String = String.Empty
        Try
            strsql = "SELECT PARAM_VALUE FROM CONFSYS.CNFGTR_PARAMETER_TABLE WHERE PARAM_CODE='FORWARDOPTION'"
            Dim ds As DataTable = objDataObject.getSQLDataTable(strsql)
            If Not IsNothing(ds) Then
                If ds.Rows.Count > 0 Then
                    If ds.Rows(0)(0).ToString().ToUpper() = "TRUE" Then
                        Return True
                    End If
                Else
                    Exit Function
                End If
            Else
                Return False
            End If
        Catch ex As Exception

        End Try

        Return Nothing
    End Function
#End Region

#Region "Get Product Index"
    ''' <summary>
    ''' Looks up PRODINDEX for a product code with a bound parameter. No row, a DBNull value or any
    ''' exception gives "". CType turns a numeric value into its text.
    ''' </summary>
    Public Function cfGetProductIndex(ByVal strLVProductCode As String) As String
        Try
            Dim strLVSQLQuery As String
            strLVSQLQuery = "select PRODINDEX from UW_INDEX_CODE_MAP where PRODCODE = :PRODUCTCODE"
            Dim dtrLVData As Data.DataRow
            dtrLVData = objDataObject.GetSQLDataRowWithParam(strLVSQLQuery, New OracleParameter() {New OracleParameter(":PRODUCTCODE", strLVProductCode)})
            If Not IsNothing(dtrLVData) Then
                If Not IsDBNull(dtrLVData(0)) Then
                    Return CType(dtrLVData(0), String)
                Else
                    Return ""
                End If
            End If
            Return ""
        Catch ex As Exception
            Return ""
        Finally
        End Try
    End Function
#End Region

#Region "Property for notification"
    ''' <summary>
    ''' Used as the ROWNUM cap in both notification queries. A value of 0 or less makes ROWNUM&lt;=n
    ''' return no rows.
    ''' </summary>
    Public Property FetchLimit() As Integer
        Get
            Return intCVFetchLimit
        End Get
        Set(ByVal Value As Integer)
            intCVFetchLimit = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns up to FetchLimit notifications sent from or to the group, ordered by workflow GUID
    ''' and then by date, newest first. The ordering sits in an inner query and ROWNUM in the outer
    ''' one, so the cap applies after sorting. Rows whose state is "Start Processing" with status
    ''' "DONE" then get a second lookup that may relabel them.
    ''' </summary>
    Public Function cfNotificationDetails(ByVal strLVUserGrpID As String) As System.Data.DataTable
        Try

            Dim sqlstring As String
            ' NOT_TYPE depends on direction. For a notification to the group, PENDING gives IN and
            ' anything else gives OUT. For one from the group, PENDING gives OUT and anything else
            ' gives IN. TXT_WORKFLOW_COMPLETE is null when the transaction's complete flag equals
            ' 1.
            sqlstring = "SELECT * FROM (SELECT a.TXT_WORKFLOW_GUID, CASE WHEN TXT_NOTIF_TO_GRP='" & strLVUserGrpID & "' THEN CASE WHEN TXT_NOTIFI_STATUS='PENDING' THEN 'IN' ELSE 'OUT' END ELSE CASE WHEN TXT_NOTIFI_STATUS='PENDING' THEN 'OUT' ELSE 'IN' END END NOT_TYPE, TXT_NOTIF_FROM_GRP, TXT_NOTIF_TO_GRP,TXT_NOTIFI_COMMENT,(SELECT DIRCAPTION FROM CONFSYS.CNFGTR_DIR_MSTR c WHERE c.DIRINDX=a.TXTLOB_ID) DIRCAPTION, (SELECT TXT_PROCESS_NAME FROM CONFSYS.WORKFLOW_PROCESS_MASTER b WHERE b.TXT_PROCESS_ID=a.TXT_PROCESS_ID) TXT_PROCESS_NAME, (SELECT TXT_STATE_DISPLAY_NAME FROM CONFSYS.WORKFLOW_STATE_MASTER d WHERE d.TXT_STATE_ID=a.TXT_STATE_ID)TXT_STATE_DISPLAY_NAME,TXT_NOTIFI_STATUS, TXT_NOTIFI_STATUS TXT_NOTIFI_STATUS1,TXT_WORKFLOW_CAPTION,TO_DATE(DT_NOTIFICATION_DATE,'DD/MM/YYYY') NOTIFICATION_DATE,TXT_OFFICE,(SELECT TXT_WORKFLOW_COMPLETE FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WF_TRANS_ID=a.txt_workflow_guid and txt_workflow_complete<>1) TXT_WORKFLOW_COMPLETE FROM INS.WORKFLOW_NOTIFICATION_TRANS a WHERE (TXT_NOTIF_FROM_GRP='" & strLVUserGrpID & "' OR TXT_NOTIF_TO_GRP='" & strLVUserGrpID & "') ORDER BY a.TXT_WORKFLOW_GUID DESC, a.dt_notification_date DESC) WHERE ROWNUM<=" & FetchLimit

            Dim dtrLVData As Data.DataTable

            Dim strLVProposalRejected As Data.DataRow
            Dim intLVDTCount As Integer
            Dim intLVDTRows As Integer

            dtrLVData = objDataObject.getSQLDataTable(sqlstring)

            If Not IsNothing(dtrLVData) Then
                intLVDTCount = dtrLVData.Rows.Count
                intLVDTRows = 0
                If intLVDTCount > 0 Then

                    For intLVDTRows = 0 To intLVDTCount - 1 Step 1

                        ' Columns 7 and 8 are TXT_STATE_DISPLAY_NAME and TXT_NOTIFI_STATUS by
                        ' their place in the select list, so reordering that list breaks these
                        ' indexes. DBNull is mapped to "" before the comparison.
                        If IIf(IsDBNull(dtrLVData.Rows(intLVDTRows)(7)), "", dtrLVData.Rows(intLVDTRows)(7)) = "Start Processing" And IIf(IsDBNull(dtrLVData.Rows(intLVDTRows)(8)), "", dtrLVData.Rows(intLVDTRows)(8)) = "DONE" Then

                            sqlstring = " SELECT v.REQUEST_STATUS"
                            sqlstring &= " FROM INS.WORKFLOW_LINKID_MAPPING a, CONFSYS.WORKFLOW_STATE_MASTER b , cnfgtr_request v "
                            sqlstring &= " WHERE a.TXT_LINK_ID_STATE = b.TXT_STATE_ID"
                            ' Column 0 holds the notification's workflow GUID. The request is
                            ' found through its TXT_DEAL_ID matching one of the workflow's link
                            ' IDs, and only one returned row is examined.
                            sqlstring &= " AND TXT_WORKFLOW_GUID = '" & dtrLVData.Rows(intLVDTRows)(0) & "' "
                            sqlstring &= " and v.TXT_DEAL_ID =TXT_LINK_ID"

                            strLVProposalRejected = objDataObject.getSQLDataRow(sqlstring)
                            If Not IsNothing(strLVProposalRejected) Then
                                If IIf(IsDBNull(strLVProposalRejected(0)), "", strLVProposalRejected(0)) = "R" Then
                                    ' The change is made only to the in-memory table, not to the
                                    ' database. Column 9, TXT_NOTIFI_STATUS1, still holds the
                                    ' stored "DONE".
                                    dtrLVData.Rows(intLVDTRows)(8) = "REJECTED"
                                End If
                            End If

                        End If

                    Next
                End If

                Return (dtrLVData)
            End If
            Return Nothing

        Catch ex As Exception
            Return Nothing
        Finally

        End Try

    End Function
    ''' <summary>
    ''' Runs the same notification query, but without the TXT_OFFICE column and without the REJECTED
    ''' relabelling. strLVSearchString is added after AND as raw SQL, so it must be a complete
    ''' condition, such as TXT_NOTIFI_STATUS='PENDING'. An empty value leaves a dangling AND.
    ''' </summary>
    Public Function cfNotificationDetailsWithCriteria(ByVal strLVUserGrpID As String, ByVal strLVSearchString As String) As System.Data.DataTable
        Try

            Dim sqlstring As String
            sqlstring = "SELECT * FROM (SELECT a.TXT_WORKFLOW_GUID, CASE WHEN TXT_NOTIF_TO_GRP='" & strLVUserGrpID & "' THEN CASE WHEN TXT_NOTIFI_STATUS='PENDING' THEN 'IN' ELSE 'OUT' END ELSE CASE WHEN TXT_NOTIFI_STATUS='PENDING' THEN 'OUT' ELSE 'IN' END END NOT_TYPE, TXT_NOTIF_FROM_GRP, TXT_NOTIF_TO_GRP,TXT_NOTIFI_COMMENT,(SELECT DIRCAPTION FROM CONFSYS.CNFGTR_DIR_MSTR c WHERE c.DIRINDX=a.TXTLOB_ID) DIRCAPTION, (SELECT TXT_PROCESS_NAME FROM CONFSYS.WORKFLOW_PROCESS_MASTER b WHERE b.TXT_PROCESS_ID=a.TXT_PROCESS_ID) TXT_PROCESS_NAME, (SELECT TXT_STATE_DISPLAY_NAME FROM CONFSYS.WORKFLOW_STATE_MASTER d WHERE d.TXT_STATE_ID=a.TXT_STATE_ID)TXT_STATE_DISPLAY_NAME,TXT_NOTIFI_STATUS, TXT_NOTIFI_STATUS TXT_NOTIFI_STATUS1,TXT_WORKFLOW_CAPTION,TO_DATE(DT_NOTIFICATION_DATE,'DD/MM/YYYY') NOTIFICATION_DATE,(SELECT TXT_WORKFLOW_COMPLETE FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WF_TRANS_ID=a.txt_workflow_guid and txt_workflow_complete<>1) TXT_WORKFLOW_COMPLETE FROM INS.WORKFLOW_NOTIFICATION_TRANS a WHERE (TXT_NOTIF_FROM_GRP='" & strLVUserGrpID & "' OR TXT_NOTIF_TO_GRP='" & strLVUserGrpID & "') AND " & strLVSearchString & " ORDER BY a.TXT_WORKFLOW_GUID DESC, a.dt_notification_date DESC) WHERE ROWNUM<=" & FetchLimit

            Dim ds As Data.DataTable
            ds = objDataObject.getSQLDataTable(sqlstring)

            If Not IsNothing(ds) Then
                Return (ds)
            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' Resolves a transaction GUID to its workflow name with a bound parameter. No row or any
    ''' exception gives "". The "=" subquery needs a single WORKFLOW_TRANSACTION row for the GUID.
    ''' </summary>
    Public Function cfGetWorkFlowNameForNotification(ByVal strLVWorkFlowGUID As String) As String
        Try
            Dim strSqlStr As String
            strSqlStr = "SELECT TXT_WORKFLOW_NAME FROM CONFSYS.WORKFLOW_MASTER  WHERE TXT_WORKFLOW_ID = (SELECT TXT_WORKFLOW_ID FROM INS.WORKFLOW_TRANSACTION  WHERE TXT_WF_TRANS_ID = :WORKFLOWGUID)"

            Dim ds As System.Data.DataRow
            ds = objDataObject.GetSQLDataRowWithParam(strSqlStr, New OracleParameter() {New OracleParameter(":WORKFLOWGUID", strLVWorkFlowGUID)})

            If Not IsNothing(ds) Then
                Return ds(0).ToString()
            Else
                Return ""
            End If
        Catch ex As Exception
            Return ""
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Returns the state name for the first transition row of the workflow. When no state matches,
    ''' the scalar subquery yields NULL, which ToString turns into "". Errors are rethrown here,
    ''' while cfGetWorkFlowNameForNotification returns "".
    ''' </summary>
    Public Function cfGetCurrentStateforNotificationFetch(ByVal strLVWorkFlowGUID As String) As String
        Try
            Dim strSqlStr As String
            Dim ds As System.Data.DataRow
            strSqlStr = "SELECT (SELECT TXT_STATE_NAME  FROM CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_ID =TXT_CURRENT_STATE_ID) FROM INS.WORKFLOW_STATE_TRANSITION WHERE TXT_WORKFLOW_GUID =:WORKFLOWGUID"
            ds = objDataObject.GetSQLDataRowWithParam(strSqlStr, New OracleParameter() {New OracleParameter(":WORKFLOWGUID", strLVWorkFlowGUID)})
            If Not IsNothing(ds) Then
                Return ds(0).ToString()
            Else
                Return ""
            End If
        Catch ex As Exception
            Throw ex
        Finally

        End Try

    End Function

#End Region
End Class
