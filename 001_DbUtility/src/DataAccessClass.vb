' Records and queries workflow progress in Oracle tables by routing every call through one
' DataObjectClass instance that the constructors create. Writes either pass arguments to a stored
' procedure through getProcArrayList, or build SELECT, INSERT and UPDATE text for getSQLDataRow,
' getSQLDataTable and ExecuteSQL. State names are turned into TXT_STATE_ID values by inline
' subqueries on CONFSYS.WORKFLOW_STATE_MASTER. Callers who want several writes grouped call
' BeginTransaction first and then CommitTransaction or RollbackTransaction. String values are
' embedded with single quotes doubled, and the quoted state lists given to the two list lookups
' are parsed and rebuilt by BuildQuotedInList.
Imports System.Data.OracleClient
Partial Public Class DataAccessClass
    ''' <summary>
    ''' The one data object that every method in this class uses; both constructors set it.
    ''' </summary>
    Private objDataObject As DataObjectClass
    ''' <summary>
    ''' True from BeginTransaction until the matching Commit or Rollback; it stops a second begin
    ''' from reaching the data object and turns a commit or rollback with no open transaction into a
    ''' no-op.
    ''' </summary>
    Private boolTransInit As Boolean
    ''' <summary>
    ''' Only stored and returned through IsWorkFlowTransaction; no method here reads it to change
    ''' what it does.
    ''' </summary>
    Private boolIsWFTrans As Boolean
    Private intCVFetchLimit As Integer

    ''' <summary>
    ''' Passes through whatever message the data object last recorded.
    ''' </summary>
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return objDataObject.ErrorMessage
        End Get
    End Property

    Public Property IsWorkFlowTransaction() As Boolean
        Get
            Return boolIsWFTrans
        End Get
        Set(ByVal value As Boolean)
            boolIsWFTrans = value
        End Set
    End Property

    ''' <summary>
    ''' Connection details are left to the parameterless DataObjectClass constructor.
    ''' </summary>
    Public Sub New()
        objDataObject = New DataObjectClass()
    End Sub

    ''' <summary>
    ''' The connection string is handed on unchanged to DataObjectClass.
    ''' </summary>
    Public Sub New(ByVal strConnStr As String)
        objDataObject = New DataObjectClass(strConnStr)
    End Sub

    Public Sub BeginTransaction()
        ' A repeated call while a transaction is open is ignored rather than nested, so only one
        ' begin reaches the data object until the flag is cleared.
        If Not IsNothing(objDataObject) And Not boolTransInit Then
            objDataObject.BeginTransaction()
            boolTransInit = True
        End If
    End Sub

    Public Sub CommitTransaction()
        ' Runs only after BeginTransaction set the flag; clearing it afterwards lets the next
        ' BeginTransaction open a fresh transaction.
        If Not IsNothing(objDataObject) And boolTransInit Then
            objDataObject.CommitTransaction()
            boolTransInit = False
        End If
    End Sub

    Public Sub RollbackTransaction()
        ' Like CommitTransaction, this does nothing unless a transaction was begun through this
        ' object.
        If Not IsNothing(objDataObject) And boolTransInit Then
            objDataObject.RollBackTransaction()
            boolTransInit = False
        End If
    End Sub

    ''' <summary>
    ''' Passes the seven inputs to INS.WORKFLOW_ROLLBACK_HANDLER, hands the procedure's message back
    ''' through ERRTXT and returns True only when that message is blank or "NA".
    ''' </summary>
    Public Function RollbackWorkFlowTransaction(ByVal WFTransactionID As String, ByVal WFStateName As String, ByVal WFStateType As String, ByVal StateLinkIdData As String, ByVal StateOtherInfo As String, ByVal UserID As String, ByVal UserRole As String, ByRef ERRTXT As String) As Boolean
        Dim objPrams() As OracleParameter
        Dim objArrayList As ArrayList
        Try
            ' Eight slots, indices 0 to 7: seven inputs in the order of this method's arguments,
            ' then the ERRTXT output.
            ReDim objPrams(7)
            objPrams(0) = New OracleParameter("WFTransactionID", OracleType.VarChar, 50)
            objPrams(1) = New OracleParameter("WFStateName", OracleType.VarChar, 200)
            objPrams(2) = New OracleParameter("WFStateType", OracleType.VarChar, 50)
            objPrams(3) = New OracleParameter("StateLinkIdData", OracleType.VarChar, 200)
            objPrams(4) = New OracleParameter("StateOtherInfo", OracleType.VarChar, 200)
            objPrams(5) = New OracleParameter("UserID", OracleType.VarChar, 51)
            objPrams(6) = New OracleParameter("UserRole", OracleType.VarChar, 50)
            objPrams(7) = New OracleParameter("ERRTXT", OracleType.VarChar, 200)

            objPrams(0).Direction = ParameterDirection.Input
            objPrams(0).Value = WFTransactionID

            objPrams(1).Direction = ParameterDirection.Input
            objPrams(1).Value = WFStateName

            objPrams(2).Direction = ParameterDirection.Input
            objPrams(2).Value = WFStateType

            objPrams(3).Direction = ParameterDirection.Input
            objPrams(3).Value = StateLinkIdData

            objPrams(4).Direction = ParameterDirection.Input
            objPrams(4).Value = StateOtherInfo

            objPrams(5).Direction = ParameterDirection.Input
            objPrams(5).Value = UserID

            objPrams(6).Direction = ParameterDirection.Input
            objPrams(6).Value = UserRole

            ' ERRTXT is the only output parameter, and its value is read below from the first
            ' element of the list that getProcArrayList returns.
            objPrams(7).Direction = ParameterDirection.Output
            objArrayList = objDataObject.getProcArrayList("INS.WORKFLOW_ROLLBACK_HANDLER", objPrams)
            ' A database NULL becomes an empty string, so the Trim calls that follow never receive
            ' DBNull.
            ERRTXT = IIf(IsDBNull(objArrayList(0)), "", objArrayList(0))
            ' Example: NULL gives "" and returns True, " NA " trims to "NA" and returns True, and
            ' "Policy locked" returns False with the text left in ERRTXT.
            Return IIf(ERRTXT.Trim() = "" Or ERRTXT.Trim() = "NA", True, False)
        Catch ex As Exception
            ' Errors propagate without touching the transaction flag, so any rollback is left to
            ' the caller.
            Throw ex
        End Try
    End Function

    ''' <summary>
    ''' Asks INS.WORKFLOW_STATE_RULE_PROCESSING for the states the given state depends on. A "1" or
    ''' "0" reply is returned as it is. Any other reply is a comma list that is returned whole if
    ''' one of its ids appears quoted in strCVInitStateIDs, and "0" otherwise.
    ''' </summary>
    Public Function cfValidateState(ByVal strLVWORKFLOW_GUID As String, ByVal strLVStateName As String, ByVal strCVInitStateIDs As String, ByVal strLVWorkFlow_Name As String) As String
        Dim objArrayList As New ArrayList()
        Dim objPrams() As OracleParameter
        Dim strStatues() As String
        Try
            ReDim objPrams(3)
            ' These three inputs keep the default Input direction and have no size. Only the
            ' output is sized, to 2000 characters, for the dependency list.
            objPrams(0) = New OracleParameter("TRANSNO", OracleType.VarChar)
            objPrams(1) = New OracleParameter("STATE_ID", OracleType.VarChar)
            objPrams(2) = New OracleParameter("WORKFLOW_NAME", OracleType.VarChar)
            objPrams(3) = New OracleParameter("DEPENDENT_STATE", OracleType.VarChar, 2000)

            objPrams(0).Value = strLVWORKFLOW_GUID
            objPrams(1).Value = strLVStateName 'TXT_STATE_ID
            objPrams(2).Value = strLVWorkFlow_Name
            objPrams(3).Direction = ParameterDirection.Output
            objArrayList = objDataObject.getProcArrayList("INS.WORKFLOW_STATE_RULE_PROCESSING", objPrams)
            ' The first list element is the procedure's output; only the literal replies "1" and
            ' "0" skip the list handling.
            If objArrayList(0) <> "1" And objArrayList(0) <> "0" Then

                ' Example: a reply of "S1,S2" splits into S1 and S2. If strCVInitStateIDs is
                ' "'S2','S5'", the check for "'S2'" succeeds and "S1,S2" is returned.
                strStatues = (objArrayList(0).ToString()).Split(",")

                If (strStatues.Length > 0) Then
                    For i As Integer = 0 To strStatues.Length - 1
                        ' This is a substring test on the quoted form, so ids in strCVInitStateIDs
                        ' must be wrapped in single quotes. Split items are not trimmed, so a
                        ' reply like "S1, S2" would look for "' S2'".
                        If strCVInitStateIDs.Contains("'" & strStatues(i) & "'") Then
                            Return CType(objArrayList(0), String)
                        End If
                    Next
                    ' None of the dependent states is among the initial states.
                    Return "0"
                End If
            Else
                Return CType(objArrayList(0), String)
            End If
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Records a visit to a state in INS.WORKFLOW_STATE_TRANSITION_DTLS. dtLVInsertDate must be
    ''' text in the DD/MM/YYYY HH24:MI:SS form, because TO_DATE parses it with that mask.
    ''' </summary>
    Public Sub csUpdateVisitedState(ByVal strLVWORKFLOW_GUID As String, ByVal strLVStateName As String, Optional ByVal strLVIsRepeteState As String = "0", Optional ByVal numLVInsertTransID As Decimal = 0, Optional ByVal dtLVInsertDate As String = "0")
        Dim objINUPDtable As DataTable
        Dim objINUPDRow As DataRow
        Dim strINUPDSQL As String = ""
        Dim strSQL As String
        Try
            ' Counts the rows already held for this workflow GUID and state name; the state id
            ' comes from the master table by subquery.
            strSQL = "SELECT COUNT(1) FROM INS.WORKFLOW_STATE_TRANSITION_DTLS " & _
                   "WHERE TXT_WORKFLOW_GUID='" & Replace(strLVWORKFLOW_GUID, "'", "''") & "'" & _
                   " AND TXT_VISITED_STATE_ID=(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & Replace(strLVStateName, "'", "''") & "')"
            objINUPDRow = objDataObject.getSQLDataRow(strSQL)
            ' If no state has that name, the subquery yields NULL, no row matches and the count is
            ' 0, so the insert path runs with a NULL state id.
            If objINUPDRow(0) > 0 Then
                'record exists so its repeat
                If strLVIsRepeteState = "0" Then

                    ' Only rows still flagged '1' are changed back to '0', so repeating the call
                    ' updates nothing more. The transaction id is inserted as an unquoted number.
                    strINUPDSQL = "UPDATE INS.WORKFLOW_STATE_TRANSITION_DTLS" & _
                    " SET TXT_IS_REPETE_STATE='0',NUM_MODIFY_TRANS_ID=" & numLVInsertTransID & " , " & _
                    "DAT_MODIFY_DATE=TO_DATE('" & Replace(dtLVInsertDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS')" & _
                    " WHERE TXT_WORKFLOW_GUID='" & Replace(strLVWORKFLOW_GUID, "'", "''") & "' AND TXT_VISITED_STATE_ID=" & _
                    "(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & Replace(strLVStateName, "'", "''") & _
                    "') AND TXT_IS_REPETE_STATE='1'"
                End If
            Else
                '"IS_REPETE_STATE '0' column indicates if its a repeted visit to the state or not.
                '0= onetime visit, 1= repeated visit at least one time.	
                strINUPDSQL = "Insert Into INS.WORKFLOW_STATE_TRANSITION_DTLS(TXT_WORKFLOW_GUID,TXT_VISITED_STATE_ID,TXT_IS_REPETE_STATE,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE)" & _
                " Values('" & Replace(strLVWORKFLOW_GUID, "'", "''") & "',(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where " & _
                "TXT_STATE_NAME='" & Replace(strLVStateName, "'", "''") & "'),'" & Replace(strLVIsRepeteState, "'", "''") & "'," & numLVInsertTransID & ",TO_DATE('" & _
                Replace(dtLVInsertDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS'))"
            End If

            ' The text stays empty when the row exists and strLVIsRepeteState is not "0", so in
            ' that case the call writes nothing.
            If strINUPDSQL <> "" Then
                objDataObject.ExecuteSQL(strINUPDSQL)
            End If
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' For one workflow GUID, returns a Hashtable that maps each mapped state's
    ''' TXT_STATE_SEARCH_NAME to its TXT_LINK_ID.
    ''' </summary>
    Public Function cfGetSateLinkIDs(ByVal strLVWORKFLOW_GUID As String) As Hashtable
        Dim conStateSearch As New Hashtable
        Dim objStateLinkTable As DataTable
        Dim objStateLinkRow As DataRow
        Dim strSQL As String
        Try
            strSQL = "SELECT WLM.TXT_LINK_ID,WSM.TXT_STATE_SEARCH_NAME " & _
                    "FROM INS.WORKFLOW_LINKID_MAPPING WLM INNER JOIN CONFSYS.WORKFLOW_STATE_MASTER " & _
                    "WSM ON WLM.TXT_LINK_ID_STATE = WSM.TXT_STATE_ID " & _
                    "WHERE WLM.TXT_WORKFLOW_GUID ='" & Replace(strLVWORKFLOW_GUID, "'", "''") & "'"
            objStateLinkTable = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(objStateLinkTable) Then
                For Each objStateLinkRow In objStateLinkTable.Rows
                    ' Column 1, the search name, is the key and column 0, the link id, is the
                    ' value. Hashtable.Add throws on a duplicate key, which fails the whole call.
                    conStateSearch.Add(objStateLinkRow(1), objStateLinkRow(0))
                Next
                Return conStateSearch
            Else
                ' Nothing is returned only when the data object returns no table; a query with no
                ' rows gives an empty Hashtable.
                Return Nothing
            End If
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Keeps the current-state row for a workflow GUID in INS.WORKFLOW_STATE_TRANSITION. The first
    ''' call inserts it with insert audit columns; later calls overwrite the state id and fill the
    ''' modify audit columns.
    ''' </summary>
    Public Sub csInsertOrUpdateCurrentState(ByVal strLVWORKFLOW_GUID As String, ByVal strLVCurrentStateName As String, ByVal numLVInsertTransID As Decimal, ByVal dtLVInsertDate As String)
        Dim objINSTransitionTbl As DataTable
        Dim objINSTransitionRow As DataRow
        Dim strINSSQL As String
        Dim strSQL As String

        Try
            '******INSERT CURRENT STATE IN INS.WORKFLOW_STATE_TRANSITION TABLE************************
            strSQL = "SELECT COUNT(1) FROM INS.WORKFLOW_STATE_TRANSITION WHERE TXT_WORKFLOW_GUID ='" & Replace(strLVWORKFLOW_GUID, "'", "''") & "'"
            ' The count decides between INSERT and UPDATE, so there is one statement per call.
            objINSTransitionRow = objDataObject.getSQLDataRow(strSQL)
            ' If no row comes back, neither statement runs and the method returns without error.
            If Not IsNothing(objINSTransitionRow) Then

                ' A count of 0 inserts. Any positive count updates every row for that GUID, with
                ' the state again resolved from its name.
                If objINSTransitionRow(0) = 0 Then
                    'No row.Insert New
                    strINSSQL = "INSERT INTO INS.WORKFLOW_STATE_TRANSITION(TXT_WORKFLOW_GUID ,TXT_CURRENT_STATE_ID,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE)" & _
                                 " VALUES('" & Replace(strLVWORKFLOW_GUID, "'", "''") & "',(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & Replace(strLVCurrentStateName, "'", "''") & _
                                "')," & numLVInsertTransID & ",TO_DATE('" & Replace(dtLVInsertDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS'))"
                    objDataObject.ExecuteSQL(strINSSQL)
                Else
                    'One row exists.Update now
                    strINSSQL = "UPDATE INS.WORKFLOW_STATE_TRANSITION SET TXT_CURRENT_STATE_ID=(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & Replace(strLVCurrentStateName, "'", "''") & "')," & _
                                "NUM_MODIFY_TRANS_ID=" & numLVInsertTransID & " , DAT_MODIFY_DATE=TO_DATE('" & Replace(dtLVInsertDate, "'", "''") & "','DD/MM/YYYY HH24:MI:SS')" & _
                                " WHERE TXT_WORKFLOW_GUID='" & Replace(strLVWORKFLOW_GUID, "'", "''") & "'"
                    objDataObject.ExecuteSQL(strINSSQL)
                End If
            End If
        Catch ex As Exception
            Throw ex

        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Maps a workflow GUID and state to a link id in INS.WORKFLOW_LINKID_MAPPING. Insert and
    ''' modify dates come from the database's SYSDATE, not from the caller, and the transaction id
    ''' is embedded as a number.
    ''' </summary>
    Public Sub csGUIDLinkIDMapping(ByVal strLVWORKFLOW_GUID As String, ByVal strLVLinkID As String, ByVal strLVCurrentStateName As String, ByVal strLVOtherStateData As String, Optional ByVal strLVStateAction As String = "", Optional ByVal strLVUpdateOnRepeat As Boolean = False, Optional ByVal numLVInsertTransID As Decimal = 0)
        Dim objMAPTable As DataTable
        Dim objMAPRow As DataRow
        Dim strSQL, strINSSQL As String

        Try
            strSQL = "SELECT COUNT(1) FROM INS.WORKFLOW_LINKID_MAPPING WHERE TXT_WORKFLOW_GUID ='" & Replace(strLVWORKFLOW_GUID, "'", "''") & "'" & _
                        " AND TXT_LINK_ID_STATE=(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & Replace(strLVCurrentStateName, "'", "''") & "')"
            ' Counts the existing mappings for this GUID and state; the result picks between first
            ' insert, repeat insert and update.
            objMAPRow = objDataObject.getSQLDataRow(strSQL)
            If Not IsNothing(objMAPRow) Then
                ' This is the first mapping for the GUID and state.
                If objMAPRow(0) = 0 Then
                    'No row.Insert New
                    If strLVOtherStateData = "NOTNILENDORSEMENT_INTERMEDIATE" Then
                        strINSSQL = "INSERT INTO INS.WORKFLOW_LINKID_MAPPING(TXT_WORKFLOW_GUID ,TXT_LINK_ID ,TXT_LINK_ID_STATE, TXT_OTHER_STATE_INFO,TXT_OTHER_INFO, DAT_INSERT_DATE, NUM_INSERT_TRANS_ID)" & _
                                " VALUES('" & Replace(strLVWORKFLOW_GUID, "'", "''") & "','" & Replace(strLVLinkID, "'", "''") & "',(Select TXT_STATE_ID From CONFSYS." & _
                                "WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & Replace(strLVCurrentStateName, "'", "''") & "'),'" & Replace(strLVOtherStateData, "'", "''") & "','NOTNIL',to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am')," & _
                                " 'dd/mm/yyyy hh:mi:ss am'), " & numLVInsertTransID & ")"
                    Else
                        strINSSQL = "INSERT INTO INS.WORKFLOW_LINKID_MAPPING(TXT_WORKFLOW_GUID ,TXT_LINK_ID ,TXT_LINK_ID_STATE, TXT_OTHER_STATE_INFO, DAT_INSERT_DATE, NUM_INSERT_TRANS_ID)" & _
                                 " VALUES('" & Replace(strLVWORKFLOW_GUID, "'", "''") & "','" & Replace(strLVLinkID, "'", "''") & "',(Select TXT_STATE_ID From CONFSYS." & _
                                 "WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & Replace(strLVCurrentStateName, "'", "''") & "'),'" & Replace(strLVOtherStateData, "'", "''") & "',to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am')," & _
                                 " 'dd/mm/yyyy hh:mi:ss am'), " & numLVInsertTransID & ")"
                    End If

                    objDataObject.ExecuteSQL(strINSSQL)
                Else
                    ' When strLVUpdateOnRepeat is False, a repeat visit adds another row instead
                    ' of updating, so one GUID and state can hold several link ids.
                    If strLVUpdateOnRepeat = False Then
                        strINSSQL = "INSERT INTO INS.WORKFLOW_LINKID_MAPPING(TXT_WORKFLOW_GUID ,TXT_LINK_ID ,TXT_LINK_ID_STATE, TXT_OTHER_STATE_INFO, DAT_INSERT_DATE, NUM_INSERT_TRANS_ID)" & _
                                 " VALUES('" & Replace(strLVWORKFLOW_GUID, "'", "''") & "','" & Replace(strLVLinkID, "'", "''") & "',(Select TXT_STATE_ID From CONFSYS." & _
                                 "WORKFLOW_STATE_MASTER Where TXT_STATE_NAME='" & Replace(strLVCurrentStateName, "'", "''") & "'),'" & Replace(strLVOtherStateData, "'", "''") & "',to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am')," & _
                                 " 'dd/mm/yyyy hh:mi:ss am'), " & numLVInsertTransID & ")"
                        objDataObject.ExecuteSQL(strINSSQL)
                    Else
                        'One row exists.Update 
                        If strLVLinkID <> "" Then
                            ' This marker also sets TXT_OTHER_INFO to 'NOTNIL_MOD', matching the
                            ' 'NOTNIL' the intermediate marker writes on insert.
                            If strLVOtherStateData = "NOTNILENDORSEMENT_REPEAT" Then
                                strINSSQL = "UPDATE INS.WORKFLOW_LINKID_MAPPING SET TXT_LINK_ID='" & Replace(strLVLinkID, "'", "''") & "',TXT_OTHER_STATE_INFO='" & Replace(strLVOtherStateData, "'", "''") & "',TXT_OTHER_INFO='NOTNIL_MOD',DAT_MODIFY_DATE=to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am'), NUM_MODIFY_TRANS_ID=" & numLVInsertTransID & " WHERE TXT_WORKFLOW_GUID='" & Replace(strLVWORKFLOW_GUID, "'", "''") & "' AND TXT_LINK_ID_STATE=(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_NAME='" & Replace(strLVCurrentStateName, "'", "''") & "')"
                            Else
                                strINSSQL = "UPDATE INS.WORKFLOW_LINKID_MAPPING SET TXT_LINK_ID='" & Replace(strLVLinkID, "'", "''") & "',TXT_OTHER_STATE_INFO='" & Replace(strLVOtherStateData, "'", "''") & "',DAT_MODIFY_DATE=to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am'), NUM_MODIFY_TRANS_ID=" & numLVInsertTransID & " WHERE TXT_WORKFLOW_GUID='" & Replace(strLVWORKFLOW_GUID, "'", "''") & "' AND TXT_LINK_ID_STATE=(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_NAME='" & Replace(strLVCurrentStateName, "'", "''") & "')"
                            End If
                        Else
                            'if link id is blank in case of back click situation
                            strINSSQL = "UPDATE INS.WORKFLOW_LINKID_MAPPING SET TXT_OTHER_STATE_INFO='" & Replace(strLVOtherStateData, "'", "''") & "',DAT_MODIFY_DATE=to_date(to_char(sysdate, 'dd/mm/yyyy hh:mi:ss am'), 'dd/mm/yyyy hh:mi:ss am'), NUM_MODIFY_TRANS_ID=" & numLVInsertTransID & " WHERE TXT_WORKFLOW_GUID='" & Replace(strLVWORKFLOW_GUID, "'", "''") & "' AND TXT_LINK_ID_STATE=(Select TXT_STATE_ID From CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_NAME='" & Replace(strLVCurrentStateName, "'", "''") & "')"
                        End If

                        ' Every row for this GUID and state is updated, whichever branch built the
                        ' text.
                        objDataObject.ExecuteSQL(strINSSQL)
                    End If
                End If
            End If
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Sub

    ''' <summary>
    ''' Returns the master rows that have a search name. If strCVInitStateIDs is empty, all such
    ''' states are returned; otherwise only those whose TXT_STATE_NAME is in the quoted list, such
    ''' as "'A','B'".
    ''' </summary>
    Public Function cfGetSearchIDDataTable(ByVal strCVInitStateIDs As String) As DataTable
        Dim objTable, objSearchIDTable As DataTable
        Dim strSQL As String
        Try
            '************************************************   GET SEARCH DISPLAY OPTIONS   ********************************************
            If strCVInitStateIDs = "" Then
                strSQL = "SELECT TXT_STATE_ID,TXT_STATE_NAME,TXT_STATE_SEARCH_NAME " & _
                            " FROM CONFSYS.WORKFLOW_STATE_MASTER WHERE " & _
                            "TXT_STATE_SEARCH_NAME IS NOT NULL"
            Else
                strSQL = "SELECT TXT_STATE_ID,TXT_STATE_NAME,TXT_STATE_SEARCH_NAME " & _
                            " FROM CONFSYS.WORKFLOW_STATE_MASTER WHERE " & _
                            "TXT_STATE_SEARCH_NAME IS NOT NULL " & _
                            "AND TXT_STATE_NAME IN (" & BuildQuotedInList(strCVInitStateIDs) & ")"
            End If

            ' The SQL text used here is the list as BuildQuotedInList rebuilt it, not the caller's
            ' raw text.
            objTable = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(objTable) Then
                objSearchIDTable = objTable
                Return objSearchIDTable
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' Any failure gives Nothing, including the ArgumentException that BuildQuotedInList
            ' raises for a malformed list, so callers cannot tell a bad list from a failed query.
            Return Nothing
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns the current state name for a workflow. With strLVStateID "0", strLVLinkID is used
    ''' directly as the workflow GUID. Otherwise it takes the greatest TXT_WORKFLOW_GUID mapped to
    ''' that link id and state id.
    ''' </summary>
    Public Function cfGetCurrentStateforFetch(ByVal strLVLinkID As String, ByVal strLVStateID As String) As String
        Dim objStatesByGUIDRow As DataRow
        Dim strSQL As String
        Try
            If strLVStateID = "0" Then
                ' The correlated subquery turns TXT_CURRENT_STATE_ID into its TXT_STATE_NAME.
                strSQL = "SELECT (SELECT TXT_STATE_NAME " & _
                            " FROM CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_ID =TXT_CURRENT_STATE_ID) " & _
                            "FROM INS.WORKFLOW_STATE_TRANSITION WHERE TXT_WORKFLOW_GUID ='" & Replace(strLVLinkID, "'", "''") & "'"
            Else
                'get current state against LinkID & SearchID combination		
                '******USE LATEST WORKFLOW GUID CREATED AFTER RETURN TO SOURCE****************
                strSQL = "SELECT (SELECT TXT_STATE_NAME " & _
                            " FROM CONFSYS.WORKFLOW_STATE_MASTER WHERE TXT_STATE_ID =TXT_CURRENT_STATE_ID) " & _
                            "FROM INS.WORKFLOW_STATE_TRANSITION WHERE TXT_WORKFLOW_GUID =(SELECT max(TXT_WORKFLOW_GUID) " & _
                            "FROM INS.WORKFLOW_LINKID_MAPPING WHERE TXT_LINK_ID='" & Replace(strLVLinkID, "'", "''") & "' AND TXT_LINK_ID_STATE='" & Replace(strLVStateID, "'", "''") & "')"

            End If
            ' A NULL name converts through ToString to "", just like the no-row case below.
            objStatesByGUIDRow = objDataObject.getSQLDataRow(strSQL)
            If Not IsNothing(objStatesByGUIDRow) Then
                Return objStatesByGUIDRow(0).ToString
            Else
                Return ""
            End If
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns the greatest TXT_WORKFLOW_GUID mapped to the link id and state id. Its transaction
    ''' row must belong to the named workflow and match either the generic LOB and process ('0','0')
    ''' or the given LOBName and strWorkFlowProcessName.
    ''' </summary>
    Public Function cfGetWorkFlowIDforFetch(ByVal strLVLinkID As String, ByVal strLVStateID As String, ByVal strLVWorkFlowName As String, ByVal strLVUserRole As String, ByVal strWorkFlowProcessName As String, ByVal LOBName As String) As String
        Dim objStatesByGUIDRow As DataRow
        Dim strSQL As String
        Try
            '******USE LATEST WORKFLOW GUID CREATED AFTER RETURN TO SOURCE****************
            strSQL = "SELECT max(a.TXT_WORKFLOW_GUID) FROM INS.WORKFLOW_LINKID_MAPPING a,INS.WORKFLOW_TRANSACTION b,CONFSYS.CNFGTR_GRP_USER c" & _
                        " WHERE a.TXT_WORKFLOW_GUID=b.TXT_WF_TRANS_ID" & _
                        " AND TXT_LINK_ID='" & Replace(strLVLinkID, "'", "''") & "' AND TXT_LINK_ID_STATE='" & Replace(strLVStateID, "'", "''") & "'"
            strSQL += " AND b.TXT_WORKFLOW_ID=(Select TXT_WORKFLOW_ID From CONFSYS.WORKFLOW_MASTER Where TXT_WORKFLOW_NAME='" & Replace(strLVWorkFlowName, "'", "''") & "')"
            ' Example: with LOBName "MOTOR" and process "P1", transactions with ('0','0') or
            ' ('MOTOR','P1') qualify, but ('MOTOR','0') does not.
            strSQL += " AND( (b.TXT_LOB_ID='0'AND b.txt_ProcessFlow_ID='0') OR (b.TXT_LOB_ID='" & Replace(LOBName, "'", "''") & "'  AND b.txt_ProcessFlow_ID='" & Replace(strWorkFlowProcessName, "'", "''") & "'))"

            objStatesByGUIDRow = objDataObject.getSQLDataRow(strSQL)
            If Not IsNothing(objStatesByGUIDRow) Then
                ' MAX over no matching rows still yields one row holding NULL, whose ToString is
                ' "", so an empty result means nothing matched.
                Return objStatesByGUIDRow(0).ToString
            Else
                Return ""
            End If
        Catch ex As Exception
            Throw ex
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns all master columns for the states in the quoted list that have a display name. An
    ''' empty list is rejected by BuildQuotedInList, and that error comes back here as Nothing.
    ''' </summary>
    Public Function cfGetLinkDataTable(ByVal strCVInitStateIDs As String) As DataTable
        Dim objTable, objDisplayTable As DataTable
        Dim strSQL As String
        Try
            strSQL = "SELECT * " & _
                        "FROM CONFSYS.WORKFLOW_STATE_MASTER WHERE " & _
                        "TXT_STATE_DISPLAY_NAME IS NOT NULL " & _
                        "AND TXT_STATE_NAME IN (" & BuildQuotedInList(strCVInitStateIDs) & ")"
            objTable = objDataObject.getSQLDataTable(strSQL)
            If Not IsNothing(objTable) Then
                objDisplayTable = objTable
                Return objDisplayTable
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Parses text such as " 'A' , 'B''C' " into quoted items and rebuilds it as "'A','B''C'". It
    ''' throws ArgumentException for empty or blank text, a missing opening quote, an unclosed
    ''' quote, a separator other than a comma, or a trailing comma.
    ''' </summary>
    Private Function BuildQuotedInList(ByVal strList As String) As String
        Dim sbResult As New System.Text.StringBuilder()
        Dim i As Integer = 0
        Dim n As Integer = strList.Length
        Do
            ' Whitespace before each item is skipped; each item must then start with a single
            ' quote.
            While i < n AndAlso Char.IsWhiteSpace(strList(i))
                i += 1
            End While
            ' Reaching the end here also rejects a trailing comma, because the loop only comes
            ' back after consuming one.
            If i >= n OrElse strList(i) <> "'"c Then
                Throw New ArgumentException("Invalid state list.")
            End If
            i += 1
            Dim sbItem As New System.Text.StringBuilder()
            Do
                If i >= n Then
                    Throw New ArgumentException("Invalid state list.")
                End If
                ' Inside an item, a doubled quote is an escaped quote and a single quote ends the
                ' item.
                If strList(i) = "'"c Then
                    If i + 1 < n AndAlso strList(i + 1) = "'"c Then
                        ' The escape collapses to one quote in the item text and is doubled again
                        ' when the item is written out.
                        sbItem.Append("'"c)
                        i += 2
                    Else
                        i += 1
                        Exit Do
                    End If
                Else
                    sbItem.Append(strList(i))
                    i += 1
                End If
            Loop
            ' Commas go only between items, so the output has no leading or trailing separator.
            If sbResult.Length > 0 Then
                sbResult.Append(",")
            End If
            sbResult.Append("'").Append(Replace(sbItem.ToString(), "'", "''")).Append("'")
            While i < n AndAlso Char.IsWhiteSpace(strList(i))
                i += 1
            End While
            ' The end of the text after a complete item is the only way out of the loop.
            If i >= n Then
                Exit Do
            End If
            ' Anything other than a comma after an item, such as "'A' 'B'", is rejected.
            If strList(i) <> ","c Then
                Throw New ArgumentException("Invalid state list.")
            End If
            i += 1
        Loop
        Return sbResult.ToString()
    End Function


End Class
