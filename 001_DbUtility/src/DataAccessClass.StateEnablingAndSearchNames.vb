Imports System.Data.OracleClient
Imports DbConnection
Imports DMS_ExceptionHandling

Partial Public Class DataAccessClass


#Region "workflow release change"

    ''' <summary>
    ''' Returns True when, after the most recent notification sent to strUserGrp for the state with
    ''' display name strStateName, any of the state's other configured notification groups has sent
    ''' a notification on the same workflow. Missing rows, null values or any exception all give
    ''' False.
    ''' </summary>
    Public Function cfStateNotificationSentBack(ByVal strWFGUID As String, ByVal strStateName As String, ByVal strUserGrp As String) As Boolean
        Try
            ' The descending ORDER BY puts the latest notification to this group in row 0, and
            ' only that row is read. The scalar subquery must match at most one state master row.
            Dim strSQL As String = "SELECT TXT_STATE_ID,TO_DATE(TO_CHAR(DT_NOTIFICATION_DATE,'DD/MM/YYYY HH:MI:SS AM'),'DD/MM/YYYY HH:MI:SS AM') FROM INS.WORKFLOW_NOTIFICATION_TRANS WHERE TXT_WORKFLOW_GUID='" & strWFGUID & "' AND TXT_NOTIF_TO_GRP='" & strUserGrp & "' AND TXT_STATE_ID = (SELECT TXT_STATE_ID FROM CONFSYS.WORKFLOW_STATE_MASTER WHERE WORKFLOW_STATE_MASTER.TXT_STATE_DISPLAY_NAME='" & strStateName & "') ORDER BY DT_NOTIFICATION_DATE DESC"
            Dim dt As DataTable = objDataObject.getSQLDataTable(strSQL)
            ' Both the state id and the notification date must be non-null, because both feed the
            ' follow-up queries.
            If Not IsNothing(dt) AndAlso dt.Rows.Count > 0 AndAlso Not IsNothing(dt.Rows(0)) AndAlso (Not IsDBNull(dt.Rows(0)(0)) And Not IsDBNull(dt.Rows(0)(1))) Then
                Dim strStateID As String = dt.Rows(0)(0).ToString()
                Dim strNotificationDate As String = DateTime.Parse(dt.Rows(0)(1)).ToString("dd/MM/yyyy hh:mm:ss tt")
                Dim strNotfiedGroups As String = ""
                ' Reads the group list configured for this state in the workflow that owns
                ' strWFGUID, limited to state-owner rows. Only the first column of the returned
                ' row is used.
                strSQL = "SELECT TXT_NOTIFI_GRP_ID FROM CONFSYS.WORKFLOW_NOTIFICATION_CONFIG WHERE TXT_WORKFLOW_ID = (SELECT TXT_WORKFLOW_ID FROM INS.WORKFLOW_TRANSACTION WHERE TXT_WF_TRANS_ID='" & strWFGUID & "') AND TXT_STATE_ID = '" & strStateID & "' AND TXT_STATE_OWNER = 1 AND NOT TXT_NOTIFI_GRP_ID IS NULL"
                Dim row As DataRow = objDataObject.getSQLDatarow(strSQL)
                If Not IsNothing(row) AndAlso Not IsDBNull(row.Item(0)) Then
                    strNotfiedGroups = row.Item(0).ToString()
                    strNotfiedGroups = strNotfiedGroups.Replace(strUserGrp, "").Trim(",")
                    strNotfiedGroups = "'" & strNotfiedGroups.Replace(",", "','") & "'"
                    ' Only notifications strictly later than the latest one to strUserGrp are
                    ' counted, so a reply stamped in the same second is not seen.
                    strSQL = "SELECT COUNT(1) FROM INS.WORKFLOW_NOTIFICATION_TRANS WHERE TXT_WORKFLOW_GUID='" & strWFGUID & "' AND TXT_NOTIF_FROM_GRP IN (" & strNotfiedGroups & ") AND DT_NOTIFICATION_DATE > TO_DATE('" & strNotificationDate & "','DD/MM/YYYY HH:MI:SS AM')"
                    row = objDataObject.getSQLDatarow(strSQL)
                    ' Any count above zero means another group has acted since the caller's group
                    ' was notified.
                    If Not IsNothing(row) AndAlso row.Item(0) > 0 Then
                        Return True
                    End If
                End If
            End If
            Return False
        Catch ex As Exception
            Return False
        End Try
    End Function

#End Region


#Region "Drawdown"


    ''' <summary>
    ''' Builds a comma-terminated list of state names enabled by dependency rules in the named
    ''' workflow. Only rules whose state id equals the start-comp link id of strLVStateName are
    ''' used. Two matching rows "X" and "Y" give "X,Y,". Callers must allow for the trailing comma;
    ''' no rows gives "".
    ''' </summary>
    Public Function cfGetTargetSatesforEnableDisable(ByVal strLVWorkflowName As String, ByVal strLVStateName As String) As String

        Dim strQuery As String = ""
        Dim row As DataRow = Nothing
        Dim dt As DataTable = Nothing
        Dim strTargetStateNames As String = ""

        Try

            strQuery = "SELECT T2.TXT_STATE_NAME FROM CONFSYS.WORKFLOW_IMD_STATE_DEP_RULE T1,CONFSYS.WORKFLOW_STATE_MASTER T2,CONFSYS.WORKFLOW_MASTER T3"
            strQuery &= " WHERE T1.TXT_WORKFLOW_ID = T3.TXT_WORKFLOW_ID AND T3.TXT_WORKFLOW_NAME = '" & strLVWorkflowName & "'"
            strQuery &= " AND T1.TXT_STATE_ID = (SELECT TXT_START_COMP_LINK_ID FROM CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_NAME = '" & strLVStateName & "')"
            strQuery &= " AND T1.TXT_ENABLE_STATE_ID = T2.TXT_STATE_ID"

            dt = objDataObject.getSQLDataTable(strQuery)

            If Not IsNothing(dt) Then

                For Each row In dt.Rows
                    ' Null state names are skipped without adding a separator.
                    If Not IsDBNull(row.Item(0)) Then
                        strTargetStateNames &= row.Item(0).ToString() & ","
                    End If
                Next
                Return strTargetStateNames
            Else
                Return ""
            End If
        Catch ex As Exception
            ' Unlike cfStateNotificationSentBack, errors here reach the caller instead of becoming
            ' an empty result.
            Throw ex
        Finally
            ' The result string is already built before Finally runs, so clearing the table does
            ' not change what is returned.
            If Not IsNothing(dt) Then
                dt.Clear()
                dt = Nothing
            End If
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns TXT_THRU_PROD_CONFIG from the first state-master row with this name. It returns ""
    ''' when there is no row or the value is null. The table name has no schema, so it resolves
    ''' through the connection's default schema.
    ''' </summary>
    Function CheckCurrentStateID(ByVal strLVStateName As String) As String

        Dim strQuery As String = ""
        Dim row As DataRow = Nothing
        Dim dt As DataTable = Nothing
        Dim strThruProductl As String = ""

        Try

            strQuery = "SELECT TXT_THRU_PROD_CONFIG FROM  " & _
                    " WorkFlow_State_Master where txt_State_Name ='" & strLVStateName & "'"

            dt = objDataObject.getSQLDataTable(strQuery)

            If Not IsNothing(dt) Then
                If dt.Rows.Count > 0 Then

                    ' Only the first row is used if several states share the name.
                    row = dt.Rows(0)
                    If Not IsDBNull(row.Item(0)) Then
                        strThruProductl = row.Item(0).ToString()
                    End If

                End If
                Return strThruProductl
            Else
                Return ""
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(dt) Then
                dt.Clear()
                dt = Nothing
            End If
        End Try

    End Function
    ''' <summary>
    ''' Reports whether the workflow GUID has a link-id mapping at the named state marked as
    ''' intermediate. The result is a Boolean held in an Object and returned as the string "True" or
    ''' "False". Despite its name, strStateID is matched against TXT_STATE_NAME.
    ''' </summary>
    Public Function RetuCurrentStateID(ByVal workFlowID As String, ByVal strStateID As String) As String
        Dim strQuery As String = ""
        Dim row As DataRow = Nothing
        Dim dt As DataTable = Nothing
        Dim skip As Object

        skip = False
        Try
            ' SUBSTR from INSTR('_')+1 keeps the text after the first underscore, so
            ' "X_INTERMEDIATE" matches. With no underscore INSTR gives 0, so SUBSTR starts at 1
            ' and a plain "INTERMEDIATE" also matches.
            strQuery = "SELECT * FROM INS.WORKFLOW_LINKID_MAPPING WHERE TXT_WORKFLOW_GUID='" & workFlowID & "' AND TXT_LINK_ID_STATE IN" & _
                       "(SELECT TXT_STATE_ID FROM WORKFLOW_STATE_MASTER WHERE TXT_STATE_NAME='" & strStateID & "') AND SUBSTR(TXT_OTHER_STATE_INFO,INSTR(TXT_OTHER_STATE_INFO,'_')+1)='INTERMEDIATE'"
            dt = objDataObject.getSQLDataTable(strQuery)
            If Not IsNothing(dt) Then
                If dt.Rows.Count > 0 Then
                    skip = True
                End If
            End If
            ' Boolean-to-String conversion happens here, so callers compare against the text
            ' "True".
            Return skip
        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(dt) Then
                dt.Clear()
                dt = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Same test as RetuCurrentStateID but for any state of the workflow. It returns "True" when at
    ''' least one intermediate mapping exists.
    ''' </summary>
    Public Function ReturnStateInfoForWorkFlow(ByVal workFlowID As String) As String
        Dim strQuery As String = ""
        Dim row As DataRow = Nothing
        Dim dt As DataTable = Nothing
        Dim skip As Object

        skip = False
        Try
            strQuery = "SELECT * FROM INS.WORKFLOW_LINKID_MAPPING WHERE TXT_WORKFLOW_GUID='" & workFlowID & "' AND SUBSTR(TXT_OTHER_STATE_INFO,INSTR(TXT_OTHER_STATE_INFO,'_')+1)='INTERMEDIATE'"
            dt = objDataObject.getSQLDataTable(strQuery)
            If Not IsNothing(dt) Then
                If dt.Rows.Count > 0 Then
                    skip = True
                End If
            End If
            Return skip
        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(dt) Then
                dt.Clear()
                dt = Nothing
            End If
        End Try
    End Function
    ''' <summary>
    ''' Lists every state named as an enable target by any dependency rule of the workflow, with a
    ''' comma after each name. The IN subquery means a state referenced by several rules still
    ''' appears once for each matching state-master row, not once per rule.
    ''' </summary>
    Public Function GetWorkFlowSatesforEnableDisable(ByVal strLVWorkflowName As String) As String

        Dim strQuery As String = ""
        Dim row As DataRow = Nothing
        Dim dt As DataTable = Nothing
        Dim strTargetStateNames As String = ""

        Try

            strQuery = "SELECT TXT_STATE_NAME  FROM WORKFLOW_STATE_MASTER WHERE TXT_STATE_ID IN (" & _
       " SELECT T1.TXT_ENABLE_STATE_ID " & _
       " FROM CONFSYS.WORKFLOW_IMD_STATE_DEP_RULE T1 ,CONFSYS.WORKFLOW_MASTER T2 WHERE T1.TXT_WORKFLOW_ID = T2.TXT_WORKFLOW_ID " & _
       " AND T2.TXT_WORKFLOW_Name='" & strLVWorkflowName & "')"

            dt = objDataObject.getSQLDataTable(strQuery)

            If Not IsNothing(dt) Then

                For Each row In dt.Rows
                    If Not IsDBNull(row.Item(0)) Then
                        strTargetStateNames &= row.Item(0).ToString() & ","
                    End If
                Next
                Return strTargetStateNames
            Else
                Return ""
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not IsNothing(dt) Then
                dt.Clear()
                dt = Nothing
            End If
        End Try

    End Function

    ''' <summary>
    ''' Finds the workflow GUID mapped to a link id and hands it to cfGetLinkIDDataTable. An empty
    ''' argument, no mapping row, a null GUID or any exception returns Nothing.
    ''' </summary>
    Public Function cfGetWFPolicyLinkIDDataTable(ByVal strLVWFLinkId As String) As System.Data.DataTable

        Dim strQuery As String = ""
        Dim row As DataRow = Nothing
        Try
            If Not String.IsNullOrEmpty(strLVWFLinkId) Then
                ' Unlike the other queries here, the link id is passed as a bind parameter, so its
                ' value is never spliced into the SQL text.
                strQuery = "select TXT_WORKFLOW_GUID from INS.WORKFLOW_LINKID_MAPPING where TXT_LINK_ID=:strLVWFLinkId"

                Dim params(0) As OracleParameter
                params(0) = New OracleParameter(":strLVWFLinkId", OracleType.VarChar)
                params(0).Value = strLVWFLinkId

                row = objDataObject.GetSQLDataRowWithParam(strQuery, params)
                If Not IsNothing(row) Then
                    If Not IsDBNull(row.Item(0)) Then
                        Return cfGetLinkIDDataTable(row.Item(0).ToString())
                    End If
                End If

            End If
            Return Nothing
        Catch ex As Exception
            Return Nothing
        End Try

    End Function
#Region "Additional Search name"

    ''' <summary>
    ''' Returns the additional search names of one state, ordered by LINK_ID. When the table is
    ''' Nothing or an error occurs, the function returns Nothing.
    ''' </summary>
    Public Function cfGetExistingAdditionalSearchName(ByVal strStateID As String) As DataTable
        Dim strQuery As String = "SELECT LINK_ID,TXT_STATE_SEARCH_NAME FROM CONFSYS.WORKFLOW_STATE_OTHER_LINK WHERE TXT_STATE_ID='" & strStateID & "' ORDER BY LINK_ID ASC"
        Dim dt As DataTable
        Try
            dt = objDataObject.getSQLDataTable(strQuery)
            If Not IsNothing(dt) Then
                Return dt

            End If

        Catch ex As Exception
            Return Nothing
        Finally

        End Try

    End Function

    ''' <summary>
    ''' Adds one search name to a state, with LINK_ID drawn from the sequence. Failures are not
    ''' thrown; their message goes into strCVErrMsg. The message is only written on failure, so
    ''' callers should clear it before calling.
    ''' </summary>
    Public Sub cfInsertAdditionalSearchName(ByVal strStateID As String, ByVal strSearchName As String, ByRef strCVErrMsg As String)
        Dim strQuery As String
        Try

            strQuery = "INSERT INTO CONFSYS.WORKFLOW_STATE_OTHER_LINK(LINK_ID,TXT_STATE_ID,TXT_STATE_SEARCH_NAME,DAT_INSERT_DATE) VALUES (CONFSYS.SEQ_OTHER_LINK_INDEX.NEXTVAL,'" & strStateID & "','" & strSearchName & "',TO_DATE(TO_CHAR(SYSDATE, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am'))"
            objDataObject.ExecuteSQL(strQuery)

        Catch ex As Exception
            strCVErrMsg = ex.Message
        End Try

    End Sub

    ''' <summary>
    ''' strStateName holds the new search name for the row with this LINK_ID. A non-numeric
    ''' strLinkID makes Convert.ToInt32 throw, and that error is reported through strCVErrMsg like a
    ''' database error.
    ''' </summary>
    Public Sub cfUpdateAdditionalSearchName(ByVal strLinkID As String, ByVal strStateName As String, ByRef strCVErrMsg As String)
        Dim strQuery As String
        Try

            strQuery = "UPDATE CONFSYS.WORKFLOW_STATE_OTHER_LINK SET TXT_STATE_SEARCH_NAME='" & strStateName & "' WHERE LINK_ID=" & Convert.ToInt32(strLinkID) & ""
            objDataObject.ExecuteSQL(strQuery)

        Catch ex As Exception
            strCVErrMsg = ex.Message
        End Try

    End Sub


    Public Function cfGetAdditionalIDDataTable(ByVal strCVInitStateIDs As String) As DataTable

        Dim dt As DataTable
        Dim strQuery As String = String.Empty
        Try


            ' strCVInitStateIDs is placed unchanged inside IN (...), so callers pass names already
            ' quoted and comma-separated, for example "'S1','S2'". When it is empty, strQuery
            ' stays empty and is still passed to getSQLDataTable.
            If strCVInitStateIDs <> "" Then
                strQuery = "SELECT TXT_STATE_SEARCH_NAME,TXT_STATE_ID,LINK_ID FROM CONFSYS.WORKFLOW_STATE_OTHER_LINK WHERE TXT_STATE_ID IN " & _
                    "(SELECT TXT_STATE_ID FROM WORKFLOW_STATE_MASTER WHERE TXT_STATE_NAME IN (" & strCVInitStateIDs & ") ) ORDER BY LINK_ID ASC"


            End If

            dt = objDataObject.getSQLDataTable(strQuery)
            If Not IsNothing(dt) Then
                Return dt

            End If

        Catch ex As Exception
            Return Nothing
        Finally

        End Try

    End Function

    ''' <summary>
    ''' NUM_REFERENCE_NUMBER is compared without quotes, so strTransactionID must be numeric text.
    ''' Empty or non-numeric input makes the query fail, and the method returns Nothing.
    ''' </summary>
    Public Function cfGetCustomerDataTable(ByVal strTransactionID As String) As DataTable

        Dim dt As DataTable
        Dim strQuery As String = String.Empty

        strQuery = "SELECT TXT_CUSTOMER_ID, TXT_CUSTOMER_NAME FROM GEN_PROP_INFORMATION_TAB WHERE NUM_REFERENCE_NUMBER=" & strTransactionID & ""

        Try
            dt = objDataObject.getSQLDataTable(strQuery)
            If Not IsNothing(dt) Then
                Return dt

            End If

        Catch ex As Exception
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Stores one workflow's values for the additional search links of a state in
    ''' WORKFLOW_LINKID_MAPPING_OTHER. The comma-separated values are paired by position with the
    ''' state's link rows ordered by LINK_ID: value i is saved with LINK_ID of row i. It inserts a
    ''' first set, or adds another set, or, when strLVUpdateOnRepeat is set, updates the existing
    ''' rows.
    ''' </summary>
    Public Sub csGUIDAdditionalLinkIDMapping(ByVal strLVWORKFLOW_GUID As String, _
                                             ByVal strLVLinkNameID As String, _
                                             ByVal strLVCurrentStateName As String, _
                                             ByVal strLVOtherStateData As String, _
                                             Optional ByVal strLVStateAction As String = "", _
                                             Optional ByVal strLVUpdateOnRepeat As Boolean = False, _
                                             Optional ByVal numLVInsertTransID As Decimal = 0)

        Dim dt As DataTable
        Dim row As DataRow
        Dim dt1 As DataTable
        Dim strLVSql As String
        Dim strLVLinkList(100) As String

        ' Nothing, empty or whitespace-only input ends the method without touching the database.
        If IsNothing(strLVLinkNameID) Then
            Return
        End If
        If strLVLinkNameID.Trim() = "" Then
            Return
        End If
        If strLVLinkNameID = String.Empty Then
            Return
        End If

        strLVLinkList = strLVLinkNameID.Split(",")


        strLVSql = "SELECT LINK_ID FROM CONFSYS.WORKFLOW_STATE_OTHER_LINK WHERE TXT_STATE_ID=" & _
           "(SELECT TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & strLVCurrentStateName & "') ORDER BY LINK_ID ASC"
        ' A state with no additional links configured gets no mapping rows.
        dt = objDataObject.getSQLDataTable(strLVSql)
        If IsNothing(dt) Then
            Return
        End If
        If dt.Rows.Count = 0 Then
            Return
        End If

        strLVSql = "SELECT COUNT(*) FROM INS.WORKFLOW_LINKID_MAPPING_OTHER WHERE TXT_WORKFLOW_GUID ='" _
                     & strLVWORKFLOW_GUID & "' AND TXT_LINK_ID_STATE=(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & strLVCurrentStateName & "')"
        row = objDataObject.getSQLDataRow(strLVSql)
        Try

            If Not IsNothing(dt) AndAlso Not IsNothing(row) Then

                ' A count of zero means this workflow has no mapping rows for the state yet, so a
                ' first set is inserted.
                If row(0) = 0 Then

                    For iLVCnt As Integer = 0 To strLVLinkList.Length - 1

                        If Not IsNothing(dt.Rows(iLVCnt)("LINK_ID").ToString().Trim()) Then
                            If strLVLinkList(iLVCnt).Length > 0 Then
                                ' Each row's ROW_ID is taken from the sequence in a separate query
                                ' just before its insert.
                                strLVSql = "Select INS.SEQ_LINK_ID_MAPPING.nextval from dual"
                                row = objDataObject.getSQLDataRow(strLVSql)
                                ' TXT_LINK_ID_CONFIG records which configured link the value
                                ' belongs to. NUM_INSERT_TRANS_ID is 0 unless the caller passes
                                ' numLVInsertTransID.
                                strLVSql = "INSERT INTO INS.WORKFLOW_LINKID_MAPPING_OTHER" & _
                                                             "(ROW_ID,TXT_WORKFLOW_GUID ,TXT_LINK_ID ,TXT_LINK_ID_STATE, TXT_OTHER_STATE_INFO,TXT_LINK_ID_CONFIG, DAT_INSERT_DATE, NUM_INSERT_TRANS_ID) VALUES(" _
                                                             & row(0) & " , '" & strLVWORKFLOW_GUID & "','" & strLVLinkList(iLVCnt) & "',(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & strLVCurrentStateName & "'),'" & strLVOtherStateData & "'," & Convert.ToInt32(dt.Rows(iLVCnt)("LINK_ID")) & ",to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am'), " & numLVInsertTransID & ")"

                                objDataObject.ExecuteSQL(strLVSql)
                            End If

                        End If
                    Next
                Else
                    ' When rows already exist and no update is requested, a further full set is
                    ' inserted next to the old rows.
                    If Not strLVUpdateOnRepeat Then

                        For iLVCnt As Integer = 0 To strLVLinkList.Length - 1
                            If strLVLinkList(iLVCnt).Length > 0 Then
                                strLVSql = "Select INS.SEQ_LINK_ID_MAPPING.nextval from dual"
                                row = objDataObject.getSQLDataRow(strLVSql)
                                strLVSql = "INSERT INTO INS.WORKFLOW_LINKID_MAPPING_OTHER" & _
                                                            "(ROW_ID,TXT_WORKFLOW_GUID ,TXT_LINK_ID ,TXT_LINK_ID_STATE, TXT_OTHER_STATE_INFO,TXT_LINK_ID_CONFIG, DAT_INSERT_DATE, NUM_INSERT_TRANS_ID) VALUES(" _
                                                            & row(0) & ",'" & strLVWORKFLOW_GUID & "','" & strLVLinkList(iLVCnt) & "',(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & strLVCurrentStateName & "'),'" & strLVOtherStateData & "'," & Convert.ToInt32(dt.Rows(iLVCnt)("LINK_ID")) & ",to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am'), " & numLVInsertTransID & ")"
                                objDataObject.ExecuteSQL(strLVSql)
                            End If
                        Next
                    Else
                        If Not strLVLinkNameID = "" Then
                            strLVSql = "SELECT * FROM INS.WORKFLOW_LINKID_MAPPING_OTHER WHERE TXT_WORKFLOW_GUID ='" _
                                       & strLVWORKFLOW_GUID & "' AND TXT_LINK_ID_STATE=(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & strLVCurrentStateName & "')"
                            ' The update path walks the existing mapping rows and gives row i the
                            ' list value and configured LINK_ID at position i. The list therefore
                            ' needs at least as many items as there are existing mapping rows.
                            dt1 = objDataObject.getSQLDataTable(strLVSql)
                            If Not dt1 Is Nothing Then
                                For iLVCntTemp As Integer = 0 To dt1.Rows.Count - 1
                                    If strLVLinkList(iLVCntTemp).Length > 0 Then
                                        ' Each row is targeted by its ROW_ID. The modify date and
                                        ' NUM_MODIFY_TRANS_ID are set, and the insert columns are
                                        ' left unchanged.
                                        strLVSql = "UPDATE INS.WORKFLOW_LINKID_MAPPING_OTHER " & _
                                                   "SET TXT_LINK_ID ='" + strLVLinkList(iLVCntTemp) + "' " & _
                                                   ",TXT_OTHER_STATE_INFO='" & strLVOtherStateData & "'" & _
                                                   ",TXT_LINK_ID_CONFIG=" & Convert.ToInt32(dt.Rows(iLVCntTemp)("LINK_ID")) & _
                                                   ",DAT_MODIFY_DATE=to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am')" & _
                                                   ", NUM_MODIFY_TRANS_ID= " & numLVInsertTransID & " WHERE TXT_WORKFLOW_GUID=" & _
                                                   "'" & strLVWORKFLOW_GUID & "' AND TXT_LINK_ID_STATE=(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_NAME='" & strLVCurrentStateName & "') AND ROW_ID=" & dt1.Rows(iLVCntTemp)("ROW_ID") & ""


                                        objDataObject.ExecuteSQL(strLVSql)
                                    End If

                                Next
                            End If
                        Else
                            strLVSql = "SELECT * FROM INS.WORKFLOW_LINKID_MAPPING_OTHER WHERE TXT_WORKFLOW_GUID ='" _
                                       & strLVWORKFLOW_GUID & "' AND TXT_LINK_ID_STATE=(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & strLVCurrentStateName & "')"
                            dt1 = objDataObject.getSQLDataTable(strLVSql)
                            If Not dt1 Is Nothing Then
                                For iLVCnt As Integer = 0 To dt1.Rows.Count - 1
                                    If strLVLinkList(iLVCnt).Length > 0 Then
                                        strLVSql = "UPDATE INS.WORKFLOW_LINKID_MAPPING_OTHER " & _
                                                   "SET TXT_OTHER_STATE_INFO='" & strLVOtherStateData & "',DAT_MODIFY_DATE=to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am'), NUM_MODIFY_TRANS_ID = " & numLVInsertTransID & " WHERE TXT_WORKFLOW_GUID=" & _
                                                   "'" & strLVWORKFLOW_GUID & "' AND TXT_LINK_ID_STATE=(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_NAME='" & strLVCurrentStateName & "') AND ROW_ID=" & dt1.Rows(iLVCnt)("ROW_ID") & ""

                                        objDataObject.ExecuteSQL(strLVSql)
                                    End If


                                Next
                            End If
                        End If


                    End If
                End If
            End If

        Catch ex As Exception
            ' All database and indexing errors from the three paths are passed on to the caller.
            Throw ex
        Finally

        End Try
    End Sub

#End Region

End Class
