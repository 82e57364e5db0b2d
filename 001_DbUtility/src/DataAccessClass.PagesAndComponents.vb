Option Strict Off
Option Explicit On

Partial Public Class DataAccessClass

    ''' <summary>
    ''' Doubles single quotes so that a value can be placed inside an SQL string literal
    ''' </summary>
    ''' <param name="strLVValue">Holds the value to be quoted</param>
    ''' <returns>String</returns>
    Private Function cfQuoteSQLText(ByVal strLVValue As String) As String
        ' This is meant only for values placed between single quotes in SQL. For example, it's
        ' becomes it''s, which Oracle reads back as it's.
        Return Replace(strLVValue, "'", "''")
    End Function

    ''' <summary>
    ''' Checks that a value is a comma separated list of SQL string or numeric literals
    ''' </summary>
    ''' <param name="strLVList">Holds the list to be checked</param>
    ''' <returns>Boolean</returns>
    Private Function cfIsSQLLiteralList(ByVal strLVList As String) As Boolean
        If strLVList Is Nothing Then
            Return False
        End If
        ' One item is either a quoted string with any embedded quote doubled, or an integer or
        ' decimal with an optional minus sign. No exponent and no leading dot are accepted. For
        ' example, 'A''B' and -12.5 match, but .5 and 1e3 do not.
        Const strLVItem As String = "(?:'(?:[^']|'')*'|-?[0-9]+(?:\.[0-9]+)?)"
        ' \A and \z bind the pattern to the whole input, so anything other than whitespace after
        ' the last item fails. At least one item is needed, so an empty string fails. For example,
        ' "'NEW', 'OPEN'" passes and "1;2" fails.
        Return System.Text.RegularExpressions.Regex.IsMatch(strLVList, "\A\s*" & strLVItem & "(?:\s*,\s*" & strLVItem & ")*\s*\z")
    End Function

    ''' <summary>
    ''' This function is to get datatable for configuring state display sequence
    ''' </summary>
    ''' <param name="strLVWorkflowID">Holds the workflow ID </param>
    ''' <param name="strLVInitStateIDs">Holds the sateid of workflow</param>
    ''' <returns>DataTable</returns>
    Public Function cfGetStateForDispSeqDataTable(ByVal strLVWorkflowID As String, ByVal strLVInitStateIDs As String) As DataTable
        Try
            Dim tblLVGetStateForDispSeq As DataTable
            Dim strLVFunctionName As String = "cfGetStateForDispSeqDataTable"
            ' The state list is put into the IN clause without quoting, so it must pass this check
            ' first. A list that is missing or malformed returns Nothing, just as a failed query
            ' does.
            If Not cfIsSQLLiteralList(strLVInitStateIDs) Then
                Return Nothing
            End If
            ' The (+) marks make T2 optional, so states with no saved sequence still come back,
            ' with a null sequence. The workflow filter sits in the outer-join condition so that
            ' it does not drop those states. Oracle sorts nulls last in an ascending ORDER BY, so
            ' unsequenced states follow the sequenced ones.
            Dim strLVQuery As String = "SELECT T1.*,T2.TXT_WORKFLOW_ID,T2.TXT_STATE_DISP_SEQ " & _
                                        "FROM CONFSYS.WORKFLOW_STATE_MASTER T1,CONFSYS.WORKFLOW_STATE_DISP_SEQ T2 " & _
                                         "WHERE T2.TXT_STATE_ID (+) = T1.TXT_STATE_ID AND T2.TXT_WORKFLOW_ID (+) = '" & cfQuoteSQLText(strLVWorkflowID) & "' AND " & _
                                                "T1.TXT_STATE_DISPLAY_NAME IS NOT NULL AND " & _
                                                "T1.TXT_STATE_NAME IN (" & strLVInitStateIDs & ") " & _
                                         "ORDER BY T2.TXT_STATE_DISP_SEQ"
            tblLVGetStateForDispSeq = objDataObject.getSQLDataTable(strLVQuery)
            If IsNothing(tblLVGetStateForDispSeq) = False Then
                Return tblLVGetStateForDispSeq
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' This function is to save state display sequence
    ''' </summary>
    ''' <param name="strLVWorkflowID">Holds the workflow ID </param>
    ''' <param name="strLVStateID">Holds the state ID </param>
    ''' <param name="strLVStateDispSeqID">Holds the sequence ID</param>
    ''' <param name="numLVInsertTransID"> Holds the insert trans ID</param>
    ''' <param name="dtLVInsertDate">Holds the insert date</param>
    ''' <returns>Integer</returns>
    Public Function cfSaveStateDisplaySequence(ByVal strLVWorkflowID As String, ByVal strLVStateID As String, ByVal strLVStateDispSeqID As String, ByVal numLVInsertTransID As Decimal, ByVal dtLVInsertDate As String) As Integer
        Try
            Dim intLVStateDispSave As Integer
            Dim strLVFunctionName As String = "cfSaveStateDisplaySequence"
            ' The delete runs before the insert so that this method leaves at most one sequence
            ' row for each workflow and state.
            If Not IsWorkFlowTransaction Then objDataObject.BeginTransaction()
            Dim strLVQuery As String = "delete from CONFSYS.WORKFLOW_STATE_DISP_SEQ where TXT_WORKFLOW_ID = '" & cfQuoteSQLText(strLVWorkflowID) & "' and TXT_STATE_ID='" & cfQuoteSQLText(strLVStateID) & "'"
            objDataObject.ExecuteSQL(strLVQuery)
            ' Failures are reported through ErrorMessage rather than by exceptions, so it is
            ' checked after every statement.
            If objDataObject.ErrorMessage <> "" Then
                If Not IsWorkFlowTransaction Then objDataObject.RollBackTransaction()
                intLVStateDispSave = 0
                Return intLVStateDispSave
            End If
            ' An empty sequence only removes the saved row and counts as success. The state then
            ' comes back with a null sequence in cfGetStateForDispSeqDataTable.
            If Not strLVStateDispSeqID = "" Then
                Dim decLVStateDispSeq As Decimal
                ' The value is parsed and written with the invariant culture, so the SQL always
                ' gets a dot as the decimal point. NumberStyles.Number also accepts group
                ' separators, so "1,000" is stored as 1000 and " 2.5 " as 2.5.
                If Not Decimal.TryParse(strLVStateDispSeqID.Trim(), System.Globalization.NumberStyles.Number, System.Globalization.CultureInfo.InvariantCulture, decLVStateDispSeq) Then
                    ' Rolling back here undoes the delete that has already run.
                    If Not IsWorkFlowTransaction Then objDataObject.RollBackTransaction()
                    intLVStateDispSave = 0
                    Return intLVStateDispSave
                End If
                ' dtLVInsertDate must be in the DD/MM/YYYY HH24:MI:SS form that TO_DATE is given
                ' here. Otherwise Oracle rejects the insert.
                strLVQuery = "insert into CONFSYS.WORKFLOW_STATE_DISP_SEQ (TXT_WORKFLOW_ID,TXT_STATE_ID,TXT_STATE_DISP_SEQ,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE) values('" & cfQuoteSQLText(strLVWorkflowID) & "','" & cfQuoteSQLText(strLVStateID) & "'," & decLVStateDispSeq.ToString(System.Globalization.CultureInfo.InvariantCulture) & "," & numLVInsertTransID & ",TO_DATE('" & cfQuoteSQLText(dtLVInsertDate) & "','DD/MM/YYYY HH24:MI:SS'))"
                objDataObject.ExecuteSQL(strLVQuery)
                If objDataObject.ErrorMessage <> "" Then
                    If Not IsWorkFlowTransaction Then objDataObject.RollBackTransaction()
                    intLVStateDispSave = 0
                    Return intLVStateDispSave
                Else
                    intLVStateDispSave = 1
                End If
            Else
                intLVStateDispSave = 1
            End If
            If Not IsWorkFlowTransaction Then objDataObject.CommitTransaction()
            Return intLVStateDispSave
        Catch ex As Exception
            If Not IsWorkFlowTransaction Then objDataObject.RollBackTransaction()
            Return 0
        Finally

        End Try
    End Function

    ''' <summary>
    ''' This function is to retrieve worlfow id for a given name 
    ''' </summary>
    ''' <param name="strLVWorkflowName"> Holds the name of the workflow</param>
    ''' <returns> String</returns>
    Public Function cfGetWorkflowID(ByVal strLVWorkflowName As String) As String
        Try
            Dim strLVFunctionName As String = "cfGetWorkflowID"
            Dim strLVQuery As String = "select TXT_WORKFLOW_ID from CONFSYS.WORKFLOW_MASTER where TXT_WORKFLOW_NAME = '" & cfQuoteSQLText(strLVWorkflowName) & "'"
            ' Only the first column of the returned row is used as the ID.
            Dim rowLVWorkflowID As DataRow = objDataObject.getSQLDataRow(strLVQuery)
            If IsNothing(rowLVWorkflowID) = False Then
                Return rowLVWorkflowID.Item(0).ToString()
            Else
                ' An empty string means either that no workflow has this name or that the lookup
                ' failed. Callers cannot tell the two apart.
                Return ""
            End If
        Catch ex As Exception

            Return ""
        Finally

        End Try
    End Function

    ''' <summary>
    ''' This function is to get the component details for a stateID
    ''' </summary>
    ''' <param name="strLVStateID"> State ID </param>
    ''' <returns> ROW </returns>
    Public Function cfGetComponentDataRow(ByVal strLVStateID As String) As DataRow
        Try
            Dim strLVFunctionName As String = "cfGetComponentDataRow"
            ' This overload reads the state-only map table. The overload that takes a workflow ID
            ' reads the per-workflow table instead.
            Dim strLVQuery As String = "select t2.* from CONFSYS.WORKFLOW_STATE_PAGE_MAP t1 inner join CONFSYS.WORKFLOW_COMPONENT " & _
                                        "t2 on t1.TXT_WORKFLOW_COMP_ID = t2.TXT_WORKFLOW_COMP_ID where TXT_STATE_ID = '" & cfQuoteSQLText(strLVStateID) & "'"
            Dim rowLVComponent As DataRow = objDataObject.getSQLDataRow(strLVQuery)
            If IsNothing(rowLVComponent) = False Then
                Return rowLVComponent
            Else
                Return Nothing
            End If
        Catch ex As Exception

            Return Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' This function is to get the component details for a stateID
    ''' </summary>
    ''' <param name="strLVWorkflowID">worklow ID </param>
    ''' <param name="strLVStateID"> State ID </param>
    ''' <returns> ROW </returns>
    Public Function cfGetComponentDataRow(ByVal strLVWorkflowID As String, ByVal strLVStateID As String) As DataRow
        Try
            Dim strLVFunctionName As String = "cfGetComponentDataRow"
            Dim strLVQuery As String = "select t2.* from CONFSYS.WORKFLOW_WF_STATE_PAGE_MAP t1 inner join " & _
                                        "CONFSYS.WORKFLOW_COMPONENT t2 on t1.TXT_WORKFLOW_COMP_ID = t2.TXT_WORKFLOW_COMP_ID " & _
                                        "where TXT_WORKFLOW_ID='" & cfQuoteSQLText(strLVWorkflowID) & "' and TXT_STATE_ID = '" & cfQuoteSQLText(strLVStateID) & "'"
            Dim rowLVComponent As DataRow = objDataObject.getSQLDataRow(strLVQuery)
            If IsNothing(rowLVComponent) = False Then
                Return rowLVComponent
            Else
                Return Nothing
            End If
        Catch ex As Exception

            Return Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' This function is used to insert the component/page
    ''' </summary>
    ''' <param name="strLVWorkflowID"> Holds the workflow ID </param>
    ''' <param name="strLVStateID"> Holds the State ID </param>
    ''' <param name="strLVComponentName"> Holds the component name</param>
    ''' <param name="strLVComponentPath">Holds the component path </param>
    ''' <param name="strLVComponentMethod">Holds the component method name </param>
    ''' <param name="strLVErrMsg">Holds the error message </param>
    ''' <returns>Integer</returns>
    Public Function cfInsertComponent(ByVal strLVWorkflowID As String, ByVal strLVStateID As String, ByVal strLVComponentName As String, _
                                      ByVal strLVComponentPath As String, ByVal strLVComponentMethod As String, ByRef strLVErrMsg As String) As Integer
        Try
            Dim strLVPageID As String
            Dim strLVFunctionName As String = "cfInsertComponent"
            Dim strLVQuery As String
            ' One transaction covers reading the new ID, inserting the component and inserting the
            ' map row. A failure at any step rolls all of them back and returns 0 with the message
            ' in strLVErrMsg.
            objDataObject.BeginTransaction()
            ' The IDs are stored as text, so they are converted before MAX. A text MAX of "9" and
            ' "10" gives "9", but the numeric MAX gives 10, so the new ID is 11.
            strLVQuery = "select nvl(max(To_Number(TXT_WORKFLOW_COMP_ID)), 0) + 1 NEW_COMP_ID from CONFSYS.WORKFLOW_COMPONENT"
            strLVPageID = objDataObject.getSQLDataRow(strLVQuery).Item("NEW_COMP_ID")
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            strLVQuery = "insert into CONFSYS.WORKFLOW_COMPONENT(TXT_WORKFLOW_COMP_ID,TXT_COMPONENT_NAME,TXT_COMP_METHOD_NAME,TXT_COMPONENT_PATH)" & _
                         " values('" & strLVPageID & "','" & cfQuoteSQLText(strLVComponentName) & "','" & cfQuoteSQLText(strLVComponentMethod) & "','" & cfQuoteSQLText(strLVComponentPath) & "')"
            objDataObject.ExecuteSQL(strLVQuery)
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            ' A workflow ID of "0" links the component to the state alone. Any other value links
            ' it to that workflow and state in the per-workflow map table.
            If (strLVWorkflowID = "0") Then
                ' strLVPageID comes from the numeric query above, not from the caller, so it is
                ' inserted without quoting.
                strLVQuery = "insert into CONFSYS.WORKFLOW_STATE_PAGE_MAP(TXT_STATE_ID,TXT_WORKFLOW_COMP_ID) values('" & cfQuoteSQLText(strLVStateID) & "','" & strLVPageID & "')"
                objDataObject.ExecuteSQL(strLVQuery)
            Else
                strLVQuery = "insert into CONFSYS.WORKFLOW_WF_STATE_PAGE_MAP(TXT_WORKFLOW_ID,TXT_STATE_ID,TXT_WORKFLOW_COMP_ID) values('" & cfQuoteSQLText(strLVWorkflowID) & "','" & cfQuoteSQLText(strLVStateID) & "','" & strLVPageID & "')"
                objDataObject.ExecuteSQL(strLVQuery)
            End If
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
    ''' This function is used to update the component/page with new values
    ''' </summary>
    ''' <param name="strLVCompID"> Holds the component ID</param>
    ''' <param name="strLVComponentName"> Holds the component name </param>
    ''' <param name="strLVComponentPath"> Holds the component path</param>
    ''' <param name="strLVComponentMethod">Holds the component method name </param>
    ''' <param name="strLVErrMsg"> Holds the error message</param>
    '''<returns> Integer </returns>
    Public Function cfUpdateComponent(ByVal strLVCompID As String, ByVal strLVComponentName As String, ByVal strLVComponentPath As String, ByVal strLVComponentMethod As String, ByRef strLVErrMsg As String) As Integer
        Try
            Dim strLVFunctionName As String = "cfUpdateComponent"
            Dim strLVQuery As String
            ' Only one statement runs in this transaction, but it is still committed or rolled
            ' back explicitly, which matches the other write methods.
            objDataObject.BeginTransaction()
            strLVQuery = "update CONFSYS.WORKFLOW_COMPONENT set TXT_COMPONENT_NAME = '" & cfQuoteSQLText(strLVComponentName) & "'," & _
                                                                       "TXT_COMP_METHOD_NAME = '" & cfQuoteSQLText(strLVComponentMethod) & "'," & _
                                                                       "TXT_COMPONENT_PATH = '" & cfQuoteSQLText(strLVComponentPath) & _
                                                                       "' where TXT_WORKFLOW_COMP_ID = '" & cfQuoteSQLText(strLVCompID) & "'"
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
   
    ''' <summary>
    ''' This function is to get datatable for retrieving page parameter mapping
    ''' </summary>
    ''' <param name="strLVStateID">Holds the state ID </param>
    ''' <param name="boolLVParamNull"> Holds whether parameters without a name are included</param>
    ''' <returns>dataTable</returns>
    Public Function cfGetPageParamMapDataTable(ByVal strLVStateID As String, ByVal boolLVParamNull As Boolean, ByVal boolLVIsSilverlightEnable As Boolean) As DataTable
        ' The flag is turned into 0 or 1 because it is compared with TXT_IS_SILVERLIGHT as a
        ' number in the query.
        Dim strIsSilverlightEnable As Integer = 0
        If (boolLVIsSilverlightEnable = True) Then
            strIsSilverlightEnable = 1
        End If
        Try
            Dim tblLVPageInstanceMap As DataTable
            Dim strLVFunctionName As String = "cfGetPageParamMapDataTable"
            Dim strQuery As String
            ' When true, rows with a null parameter name are included. When false, they are
            ' filtered out.
            If boolLVParamNull Then
                strQuery = "select t2.* from CONFSYS.WORKFLOW_STATE_PAGE_MAP t1 inner join CONFSYS.WORKFLOW_PAGE_PARAM_MAP t2 on t1.TXT_PAGE_PARAM_ID = t2.TXT_PAGE_PARAM_ID where TXT_STATE_ID = '" & cfQuoteSQLText(strLVStateID) & "' AND TXT_IS_SILVERLIGHT=" & strIsSilverlightEnable
            Else
                strQuery = "select t2.* from CONFSYS.WORKFLOW_STATE_PAGE_MAP t1 inner join CONFSYS.WORKFLOW_PAGE_PARAM_MAP t2 on t1.TXT_PAGE_PARAM_ID = t2.TXT_PAGE_PARAM_ID where t2.TXT_PARAM_NAME is not null and TXT_STATE_ID = '" & cfQuoteSQLText(strLVStateID) & "' AND TXT_IS_SILVERLIGHT=" & strIsSilverlightEnable

            End If
            tblLVPageInstanceMap = objDataObject.getSQLDataTable(strQuery)
            If IsNothing(tblLVPageInstanceMap) = False Then
                Return tblLVPageInstanceMap
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' This function is to get datatable for retrieving page parameter mapping
    ''' </summary>
    ''' <param name="strLVStateID">Holds the state ID </param>
    ''' <param name="boolLVParamNull"> Holds whether parameters without a name are included</param>
    ''' <returns>dataTable</returns>
    Public Function cfGetPageParamMapDataTable(ByVal strLVWorkflowID As String, ByVal strLVStateID As String, ByVal boolLVParamNull As Boolean, ByVal boolLVIsSilverlightEnable As Boolean) As DataTable
        Dim strIsSilverlightEnable As Integer = 0
        If (boolLVIsSilverlightEnable = True) Then
            strIsSilverlightEnable = 1
        End If
        Try
            Dim tblLVPageInstanceMap As DataTable
            Dim strLVFunctionName As String = "cfGetPageParamMapDataTable"
            Dim strQuery As String
            If boolLVParamNull Then
                strQuery = "select t2.* from CONFSYS.WORKFLOW_WF_STATE_PAGE_MAP t1 inner " & _
                "join CONFSYS.WORKFLOW_PAGE_PARAM_MAP t2 on t1.TXT_PAGE_PARAM_ID = t2.TXT_PAGE_PARAM_ID " & _
                "where TXT_WORKFLOW_ID='" & cfQuoteSQLText(strLVWorkflowID) & "' and TXT_STATE_ID = '" & cfQuoteSQLText(strLVStateID) & "' AND TXT_IS_SILVERLIGHT=" & strIsSilverlightEnable
            Else
                strQuery = "select t2.* from CONFSYS.WORKFLOW_WF_STATE_PAGE_MAP t1 inner " & _
                "join CONFSYS.WORKFLOW_PAGE_PARAM_MAP t2 on t1.TXT_PAGE_PARAM_ID = t2.TXT_PAGE_PARAM_ID " & _
                "where t2.TXT_PARAM_NAME is not null and TXT_WORKFLOW_ID='" & cfQuoteSQLText(strLVWorkflowID) & "' and TXT_STATE_ID = '" & cfQuoteSQLText(strLVStateID) & "' AND TXT_IS_SILVERLIGHT=" & strIsSilverlightEnable
            End If
            tblLVPageInstanceMap = objDataObject.getSQLDataTable(strQuery)
            If IsNothing(tblLVPageInstanceMap) = False Then
                Return tblLVPageInstanceMap
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        Finally

        End Try
    End Function

    ''' <summary>
    ''' This function is used to delete the page parameter mapping details for a state
    ''' </summary>
    ''' <param name="strLVStateID">Holds the state ID </param>
    ''' <returns> Integer</returns>
    Public Function cfDeletePageParamMapDataTable(ByVal strLVStateID As String, Optional ByVal strLVWorkflowID As String = "0") As Integer
        Dim intLVPageParamMapDelete As Integer = 0
        Dim strLVFunctionName As String = "cfDeletePageParamMapDataTable"
        Dim strLVQuery As String
        Try
            ' The parameter rows go first because their IDs are found through the map rows.
            ' Deleting the map rows first would leave this subquery empty and the parameter rows
            ' in place.
            objDataObject.BeginTransaction()
            ' The default of "0" deletes through the state-only map table. Any other workflow ID
            ' deletes through the per-workflow table for that workflow and state.
            If (strLVWorkflowID = "0") Then
                strLVQuery = "delete CONFSYS.WORKFLOW_PAGE_PARAM_MAP where TXT_PAGE_PARAM_ID in(select TXT_PAGE_PARAM_ID from CONFSYS.WORKFLOW_STATE_PAGE_MAP where TXT_STATE_ID = '" & cfQuoteSQLText(strLVStateID) & "')"
            Else
                strLVQuery = "delete CONFSYS.WORKFLOW_PAGE_PARAM_MAP where TXT_PAGE_PARAM_ID in(select TXT_PAGE_PARAM_ID from CONFSYS.WORKFLOW_WF_STATE_PAGE_MAP where TXT_WORKFLOW_ID='" & cfQuoteSQLText(strLVWorkflowID) & "' and TXT_STATE_ID = '" & cfQuoteSQLText(strLVStateID) & "')"
            End If
            objDataObject.ExecuteSQL(strLVQuery)
            If Not objDataObject.ErrorMessage = "" Then
                intLVPageParamMapDelete = 0
                objDataObject.RollBackTransaction()
                Return intLVPageParamMapDelete
            End If
            If (strLVWorkflowID = "0") Then
                strLVQuery = "delete CONFSYS.WORKFLOW_STATE_PAGE_MAP where TXT_STATE_ID = '" & cfQuoteSQLText(strLVStateID) & "'"
            Else
                strLVQuery = "delete CONFSYS.WORKFLOW_WF_STATE_PAGE_MAP where TXT_WORKFLOW_ID='" & cfQuoteSQLText(strLVWorkflowID) & "' and TXT_STATE_ID = '" & cfQuoteSQLText(strLVStateID) & "'"
            End If
            objDataObject.ExecuteSQL(strLVQuery)
            If Not objDataObject.ErrorMessage = "" Then
                intLVPageParamMapDelete = 0
                objDataObject.RollBackTransaction()
                Return intLVPageParamMapDelete
            End If
            intLVPageParamMapDelete = 1
            objDataObject.CommitTransaction()
            Return intLVPageParamMapDelete
        Catch ex As Exception
            ' An exception returns 0, the same as a reported error. Unlike the insert and update
            ' methods, no message is passed back.
            objDataObject.RollBackTransaction()
            Return intLVPageParamMapDelete
        Finally

        End Try
    End Function

    ''' <summary>
    ''' This function is used to insert page parameters
    ''' </summary>
    ''' <param name="strLVStateID">Holds the state ID </param>
    ''' <param name="strLVPageName">Holds the page name</param>
    ''' <param name="strLVParamName">Holds the parameter name</param>
    ''' <param name="strLVFixedValue">Holds the parameter fixed value</param>
    ''' <param name="strLVDynamicValue">Holds the parameter dynamic value</param>
    ''' <param name="numLVInsertTransID">Holds the transaction ID</param>
    ''' <param name="dtLVInsertDate"> Holds the date and time when form inserted </param>
    ''' <returns> Integer </returns>
    Public Function cfInsertPage(ByVal strLVWorkflowID As String, ByVal strLVStateID As String, ByVal boolLVIsDynamic As Boolean, ByVal strLVPageName As String, ByVal strLVParamName As String, ByVal strLVFixedValue As String, ByVal strLVDynamicValue As String, ByVal numLVInsertTransID As Decimal, ByVal dtLVInsertDate As String, ByVal boolLVIsSilverlightEnabled As Boolean, ByRef strLVErrMsg As String) As Integer
        Dim strLVFunctionName As String = "cfInsertPage"
        Dim strLVPageParamID As String
        Dim strLVQuery As String
        Dim strIsSilverlightEnable As Integer = 0
        If (boolLVIsSilverlightEnabled = True) Then
            strIsSilverlightEnable = 1
        End If
        Try
            objDataObject.BeginTransaction()
            ' This is the same numeric MAX + 1 scheme as for component IDs. The new ID is then
            ' used for both the parameter row and its map row.
            strLVQuery = "select nvl(max(To_Number(TXT_PAGE_PARAM_ID)), 0) + 1 NEW_PAGE_PARAM_ID from CONFSYS.WORKFLOW_PAGE_PARAM_MAP"
            strLVPageParamID = objDataObject.getSQLDataRow(strLVQuery).Item("NEW_PAGE_PARAM_ID")
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            ' A static parameter fills only TXT_PARAM_VALUE, and a dynamic one fills only
            ' TXT_DYNAMIC_PARAM_VAL. The other value column is not set.
            If Not boolLVIsDynamic Then
                strLVQuery = "insert into CONFSYS.WORKFLOW_PAGE_PARAM_MAP(TXT_PAGE_PARAM_ID,TXT_PAGE_NAME,TXT_PARAM_NAME,TXT_PARAM_VALUE,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE,TXT_IS_SILVERLIGHT) values('" & _
                          strLVPageParamID & "','" & cfQuoteSQLText(strLVPageName) & "','" & cfQuoteSQLText(strLVParamName) & "','" & _
                          cfQuoteSQLText(strLVFixedValue) & "'," & numLVInsertTransID & ",TO_DATE('" & cfQuoteSQLText(dtLVInsertDate) & _
                          "','DD/MM/YYYY HH24:MI:SS'), " & strIsSilverlightEnable & ")"
                objDataObject.ExecuteSQL(strLVQuery)
            Else
                strLVQuery = "insert into CONFSYS.WORKFLOW_PAGE_PARAM_MAP(TXT_PAGE_PARAM_ID,TXT_PAGE_NAME,TXT_PARAM_NAME,TXT_DYNAMIC_PARAM_VAL,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE,TXT_IS_SILVERLIGHT) values('" & _
                          strLVPageParamID & "','" & cfQuoteSQLText(strLVPageName) & "','" & cfQuoteSQLText(strLVParamName) & "','" & _
                          cfQuoteSQLText(strLVDynamicValue) & "'," & numLVInsertTransID & ",TO_DATE('" & cfQuoteSQLText(dtLVInsertDate) & _
                          "','DD/MM/YYYY HH24:MI:SS')," & strIsSilverlightEnable & ")"
                objDataObject.ExecuteSQL(strLVQuery)
            End If
            If objDataObject.ErrorMessage <> "" Then
                objDataObject.RollBackTransaction()
                strLVErrMsg = objDataObject.ErrorMessage
                Return 0
            End If
            ''Maping is to be saaved only when the state ID is specified. 
            ''Only in case of updation of pages is stae ID ignored and calles with a 0 value.
            If (strLVWorkflowID = "0") Then
                strLVQuery = "insert into CONFSYS.WORKFLOW_STATE_PAGE_MAP(TXT_STATE_ID,TXT_PAGE_PARAM_ID,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE) values('" & _
                                    cfQuoteSQLText(strLVStateID) & "','" & strLVPageParamID & "'," & numLVInsertTransID & ",TO_DATE('" & cfQuoteSQLText(dtLVInsertDate) & _
                                    "','DD/MM/YYYY HH24:MI:SS'))"
                objDataObject.ExecuteSQL(strLVQuery)
            Else
                strLVQuery = "insert into CONFSYS.WORKFLOW_WF_STATE_PAGE_MAP(TXT_WORKFLOW_ID,TXT_STATE_ID,TXT_PAGE_PARAM_ID,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE) values('" & _
                            cfQuoteSQLText(strLVWorkflowID) & "','" & cfQuoteSQLText(strLVStateID) & "','" & strLVPageParamID & "'," & numLVInsertTransID & ",TO_DATE('" & cfQuoteSQLText(dtLVInsertDate) & _
                            "','DD/MM/YYYY HH24:MI:SS'))"
                objDataObject.ExecuteSQL(strLVQuery)
            End If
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
    ''' This function is used to update the page parameter 
    ''' </summary>
    ''' <param name="strLVPageID">Holds the page ID </param>
    ''' <param name="boolLVIsDynamic"> Holds the boolean value for static or dynamic</param>
    ''' <param name="strLVPageName">Holds the page name</param>
    ''' <param name="strLVParamName"> Holds the parameter name</param>
    ''' <param name="strLVFixedValue"> Holds the fixed value </param>
    ''' <param name="strLVDynamicValue"> Holds the dynamic value</param>
    ''' <param name="numLVModifyTransID">Holds the transaction ID</param>
    ''' <param name="dtLVModifyDate"> Holds the date and time when form updated</param>
    ''' <param name="strLVErrMsg">Holds the error message</param>
    ''' <returns> Integer </returns>
    Public Function cfUpdatePage(ByVal strLVPageID As String, ByVal boolLVIsDynamic As Boolean, ByVal strLVPageName As String, ByVal strLVParamName As String, ByVal strLVFixedValue As String, ByVal strLVDynamicValue As String, ByVal numLVModifyTransID As Decimal, ByVal dtLVModifyDate As String, ByVal boolLVIsSilverlightEnabled As Boolean, ByRef strLVErrMsg As String) As Integer
        Dim strLVFunctionName As String = "cfUpdatePage"
        Dim strLVQuery As String
        Dim strIsSilverlightEnable As Integer = 0
        If (boolLVIsSilverlightEnabled = True) Then
            strIsSilverlightEnable = 1
        End If
        Try
            objDataObject.BeginTransaction()
            If Not boolLVIsDynamic Then
                ' The value column of the other kind is overwritten as well, so a parameter that
                ' changes between static and dynamic keeps no value from its earlier kind.
                strLVQuery = "update CONFSYS.WORKFLOW_PAGE_PARAM_MAP set TXT_PAGE_NAME = '" & cfQuoteSQLText(strLVPageName) & "',TXT_PARAM_NAME = '" & cfQuoteSQLText(strLVParamName) & "',TXT_PARAM_VALUE = '" & cfQuoteSQLText(strLVFixedValue) & "',TXT_DYNAMIC_PARAM_VAL = ''," & _
                            "NUM_MODIFY_TRANS_ID=" & numLVModifyTransID & " , DAT_MODIFY_DATE=TO_DATE('" & cfQuoteSQLText(dtLVModifyDate) & "','DD/MM/YYYY HH24:MI:SS'),TXT_IS_SILVERLIGHT=" & strIsSilverlightEnable & " where TXT_PAGE_PARAM_ID = '" & cfQuoteSQLText(strLVPageID) & "'"
                objDataObject.ExecuteSQL(strLVQuery)
            Else
                strLVQuery = "update CONFSYS.WORKFLOW_PAGE_PARAM_MAP set TXT_PAGE_NAME = '" & cfQuoteSQLText(strLVPageName) & "',TXT_PARAM_NAME = '" & cfQuoteSQLText(strLVParamName) & "',TXT_PARAM_VALUE = ''," & _
                            "TXT_DYNAMIC_PARAM_VAL = '" & cfQuoteSQLText(strLVDynamicValue) & "',NUM_MODIFY_TRANS_ID=" & numLVModifyTransID & " , DAT_MODIFY_DATE=TO_DATE('" & cfQuoteSQLText(dtLVModifyDate) & "','DD/MM/YYYY HH24:MI:SS') ,TXT_IS_SILVERLIGHT=" & strIsSilverlightEnable & " where TXT_PAGE_PARAM_ID = '" & cfQuoteSQLText(strLVPageID) & "'"
                objDataObject.ExecuteSQL(strLVQuery)
            End If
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
  
End Class
