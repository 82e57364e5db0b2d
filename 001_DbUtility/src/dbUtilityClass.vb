Imports Datedll.DateClass
Imports System.Data.OracleClient


Imports System.Web
Imports System.Web.Mail
Imports System.Net.Mail
Imports System.Security.Cryptography

Partial Public Class dbutil

    'Added for genral proposal re-open
    Public Function getRiskSerialTemp(ByVal Reference_typ As Object, ByRef msg As String, Optional ByRef objCVOraDatabase As Object = Nothing) As Integer

        ' Only runs when a database object is supplied; with none, nothing executes and the
        ' function returns 0 with msg unchanged, so 0 is not proof that a lookup happened.
        Dim lvstrSPName As String
        Dim objDateClass As New Datedll.DateClass
        Dim result As Integer
        Try
            If Not IsNothing(objCVOraDatabase) Then

                ' Parameters are added to the caller's shared object by name, so they must be
                ' removed before the same object binds another statement, which the removals below
                ' and the Finally loop take care of.
                objCVOraDatabase.Parameters.Add("num_reference_number", Reference_typ.REFERENCE_NUM, 1, 2)
                ' The reference date is formatted as dd/MM/yyyy text and parsed back with that
                ' exact pattern, so only day, month and year reach the bind; text that fails to
                ' parse throws and ends in the Catch with -1.
                objCVOraDatabase.Parameters.Add("dat_reference_date", DateTime.ParseExact(objDateClass.FormatString(Reference_typ.REFERENCE_DATE, "dd/MM/yyyy"), "dd/MM/yyyy", Nothing), 1, 12)
                ' E_MSG goes in carrying the caller's current msg and is read back after execution
                ' as the procedure's message.
                objCVOraDatabase.Parameters.Add("E_MSG", msg, 2, 1)
                objCVOraDatabase.Parameters.Add("result", 0, 2)

                ' The anonymous PL/SQL block assigns the function's return value to the :result
                ' bind, which is what is read back below; the parameter names here must match the
                ' names added above.
                lvstrSPName = "declare result Number; Begin :result := CNFGTR_GET_RISK_SERIAL(:num_reference_number,:dat_reference_date,:E_MSG); end;"

                objCVOraDatabase.ExecuteSQL(lvstrSPName)

                ' A database NULL message becomes an empty string, so callers can test msg with a
                ' plain string comparison.
                msg = IIf(IsDBNull(objCVOraDatabase.Parameters("E_MSG").Value), "", objCVOraDatabase.Parameters("E_MSG").Value)
                result = objCVOraDatabase.Parameters("result").Value

                ' Named removals run only on success; if execution throws, the Finally loop still
                ' empties the collection.
                objCVOraDatabase.Parameters.Remove("E_MSG")
                objCVOraDatabase.Parameters.Remove("result")
                objCVOraDatabase.Parameters.Remove("dat_reference_date")
                objCVOraDatabase.Parameters.Remove("num_reference_number")
                getRiskSerialTemp = result

            End If
        Catch ex As Exception
            ' The database error text is replaced with a fixed message, so the cause is not passed
            ' to the caller.
            msg = "Error in getting risk serial"
            getRiskSerialTemp = -1
        Finally
            If Not IsNothing(objCVOraDatabase) Then
                ' Removing index 0 until the count reaches zero clears every parameter, including
                ' any left by an earlier call on the same object.
                While objCVOraDatabase.Parameters.Count > 0
                    objCVOraDatabase.Parameters.Remove(0)
                End While
            End If
        End Try

    End Function


    ''' <summary>
    ''' Returns 1 on success and 0 on failure, since False converts to 0 in an Integer function;
    ''' strLVErrMsg is set only on failure.
    ''' </summary>
    Public Function cfInsertRejectionDetails(ByVal strLVMapProposalNum As String, ByVal strLVTransactionType As String, _
                                            ByVal numLVRejectCode As Decimal, ByVal txtLVRejectDesc As String, _
                                            ByVal txtLVRejectUserID As String, ByVal numRejectTransID As Decimal, ByVal txtLVRejectRemarks As String, _
                                            ByVal txtLVRejectType As String, ByVal numLVReferenceNumber As Decimal, ByRef strLVErrMsg As String, _
                                            Optional ByVal strLVNavigationPath As String = "") As Integer

        'Function to insert rejection details
        Dim strLVQuery As String

        Try

            ' Each call builds a new DataObjectClass in the class-level field and sets it to
            ' Nothing in Finally, so no transaction stays open across calls.
            objCVDataObjectClass = New DataObjectClass
            objCVDataObjectClass.BeginTransaction()

            If (strLVNavigationPath <> "") Then
                ' Every "../" segment is removed, so "../../Home/Page.aspx" is stored as
                ' "Home/Page.aspx".
                strLVNavigationPath = strLVNavigationPath.Replace("../", "")
            End If

            If txtLVRejectDesc <> "" Then
                ' Single quotes in the description and remarks are removed outright, while the
                ' other text values below keep them by doubling each quote inside the literal.
                txtLVRejectDesc = txtLVRejectDesc.Replace("'", "")
            End If

            If txtLVRejectRemarks <> "" Then
                txtLVRejectRemarks = txtLVRejectRemarks.Replace("'", "")
            End If
            strLVQuery = "insert into INS.CNFGTR_MAN_SYS_REJECT_DTLS(TXT_MAP_PROPOSAL," & _
                    "TXT_TRANSACTION_TYPE,NUM_REJECT_CODE,TXT_REJECT_DESC,DAT_REJECT_DATE," & _
                    "TXT_REJECT_USER_ID,NUM_INSERT_TRANS_ID,DAT_INSERT_DATE,TXT_REJECT_REMARKS," & _
                    "TXT_REJECT_TYPE,NUM_REFERENCE_NUMBER,TXT_NAVIGATION_PATH) values('" & Replace(strLVMapProposalNum, "'", "''") & "'" & _
                    ",'" & Replace(strLVTransactionType, "'", "''") & "'," & numLVRejectCode & ",'" & txtLVRejectDesc & "'," & _
                    "SYSDATE,'" & Replace(txtLVRejectUserID, "'", "''") & "'," & numRejectTransID & _
                    ",SYSDATE" & ",'" & txtLVRejectRemarks & "'" & ",'" & Replace(txtLVRejectType, "'", "''") & "'," & numLVReferenceNumber & ",'" & Replace(strLVNavigationPath, "'", "''") & "')"
            ' Failure is reported through ErrorMessage rather than an exception, so it is checked
            ' right after execution to choose between rollback and commit.
            objCVDataObjectClass.ExecuteSQL(strLVQuery)

            If objCVDataObjectClass.ErrorMessage <> "" Then
                objCVDataObjectClass.RollBackTransaction()
                strLVErrMsg = objCVDataObjectClass.ErrorMessage
                cfInsertRejectionDetails = False
                ' Exit Function inside the Try still runs the Finally block, which releases the
                ' data object.
                Exit Function
            Else
                objCVDataObjectClass.CommitTransaction()
                cfInsertRejectionDetails = 1
            End If
        Catch ex As Exception
            ' Exceptions get the same rollback as a reported error, and the exception text goes
            ' back through strLVErrMsg.
            objCVDataObjectClass.RollBackTransaction()
            strLVErrMsg = ex.Message
            objCVDataObjectClass = Nothing
            cfInsertRejectionDetails = False
        Finally
            objCVDataObjectClass = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Removes only the proposal's rejection rows that are still open, meaning rows with no close
    ''' date and no close user; closed rows stay as history.
    ''' </summary>
    Public Function cfDeleteRejectionDetails(ByVal strLVMapProposalNum As String, ByVal numLVReferenceNumber As Decimal, ByRef strLVErrMsg As String) As Integer

        'Function to delete rejection details
        Dim strLVQuery As String

        Try

            objCVDataObjectClass = New DataObjectClass
            objCVDataObjectClass.BeginTransaction()

            ' In Oracle an empty string is treated as NULL, so the IS NULL tests are what pick out
            ' the open rows.
            strLVQuery = "DELETE FROM INS.CNFGTR_MAN_SYS_REJECT_DTLS where TXT_MAP_PROPOSAL = '" & Replace(strLVMapProposalNum, "'", "''") & "'" & _
                    " AND  (DAT_REJECT_CLOSE_DATE= '' OR DAT_REJECT_CLOSE_DATE IS NULL) AND (TXT_REJECT_CLOSE_USER_ID = '' OR TXT_REJECT_CLOSE_USER_ID IS NULL)"

            objCVDataObjectClass.ExecuteSQL(strLVQuery)

            If objCVDataObjectClass.ErrorMessage <> "" Then
                objCVDataObjectClass.RollBackTransaction()
                strLVErrMsg = objCVDataObjectClass.ErrorMessage
                cfDeleteRejectionDetails = False
                Exit Function
            End If
            objCVDataObjectClass.CommitTransaction()
            ' A delete that matches no rows still commits and returns 1.
            cfDeleteRejectionDetails = 1
        Catch ex As Exception
            objCVDataObjectClass.RollBackTransaction()
            strLVErrMsg = ex.Message
            objCVDataObjectClass = Nothing
            cfDeleteRejectionDetails = False
        Finally
            objCVDataObjectClass = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Closes every open rejection row of the proposal in one statement, stamping SYSDATE, the
    ''' closing user and transaction ID, and overwriting the reference number with the given value.
    ''' </summary>
    Public Function cfUpdateRejectionClosureDetails(ByVal strLVMapProposalNum As String, ByVal strLVRejectCloseUserID As String, ByVal strLVRejectCloseTransID As String, ByVal numLVReferenceNumber As Decimal, ByRef strLVErrMsg As String) As Integer

        'Function to update rejection details
        Dim strLVQuery As String

        Try

            objCVDataObjectClass = New DataObjectClass
            objCVDataObjectClass.BeginTransaction()

            ' The transaction ID arrives as a string and is written as a quoted literal into
            ' NUM_MODIFY_TRANS_ID, leaving the numeric conversion to Oracle.
            strLVQuery = "update INS.CNFGTR_MAN_SYS_REJECT_DTLS set DAT_REJECT_CLOSE_DATE = SYSDATE,TXT_REJECT_CLOSE_USER_ID='" & Replace(strLVRejectCloseUserID, "'", "''") & "',NUM_MODIFY_TRANS_ID='" & Replace(strLVRejectCloseTransID, "'", "''") & "',DAT_MODIFY_DATE=SYSDATE,NUM_REFERENCE_NUMBER=" & numLVReferenceNumber & " where " & _
                        "(DAT_REJECT_CLOSE_DATE= '' OR DAT_REJECT_CLOSE_DATE IS NULL) AND (TXT_REJECT_CLOSE_USER_ID = '' OR TXT_REJECT_CLOSE_USER_ID IS NULL)" & _
                        " and  TXT_MAP_PROPOSAL = '" & Replace(strLVMapProposalNum, "'", "''") & "'"

            objCVDataObjectClass.ExecuteSQL(strLVQuery)
            If objCVDataObjectClass.ErrorMessage <> "" Then
                objCVDataObjectClass.RollBackTransaction()
                strLVErrMsg = objCVDataObjectClass.ErrorMessage
                cfUpdateRejectionClosureDetails = False
                Exit Function
            End If
            objCVDataObjectClass.CommitTransaction()
            cfUpdateRejectionClosureDetails = 1
        Catch ex As Exception
            objCVDataObjectClass.RollBackTransaction()
            strLVErrMsg = ex.Message
            objCVDataObjectClass = Nothing
            cfUpdateRejectionClosureDetails = False
        Finally
            objCVDataObjectClass = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Read-only lookup, so no transaction is opened; it returns the parameter value as text, or an
    ''' empty string when no applicable row exists or an error occurs.
    ''' </summary>
    Public Function cfGetProductGeneralParams(ByVal strLVProductCode As String, ByVal strLVParamKey As String, ByRef strLVErrMsg As String) As String

        Dim strLVQuery As String
        Dim dtrLVRow As DataRow

        Try
            objCVDataObjectClass = New DataObjectClass
            ' The key is matched case-insensitively, since the column is upper-cased in SQL and
            ' the argument with UCase, and rows count only when NUM_APPLICABLE is 1.
            strLVQuery = "Select TXT_PARAM_VALUE from " & _
                    "CNFGTR_PRODUCT_GENERAL_PARAMS where TXT_PRODUCT_CODE = '" & Replace(strLVProductCode, "'", "''") & "' and UPPER(TXT_PARAM_KEY) = '" & Replace(UCase(strLVParamKey), "'", "''") & "' and NUM_APPLICABLE=1 "

            dtrLVRow = objCVDataObjectClass.getSQLDataRow(strLVQuery) 'Req to get params on CF using LC
            If Not IsNothing(dtrLVRow) Then
                objCVDataObjectClass = Nothing
                ' Only the first column of the returned row is used, and a NULL value comes back
                ' as an empty string, the same as a missing row.
                cfGetProductGeneralParams = dtrLVRow.Item(0).ToString
                Exit Function
            End If
            ' strLVErrMsg is written only when the data object reported an error, so a missing row
            ' leaves the caller's message untouched.
            If objCVDataObjectClass.ErrorMessage <> "" Then strLVErrMsg = objCVDataObjectClass.ErrorMessage
            objCVDataObjectClass = Nothing
            cfGetProductGeneralParams = ""

        Catch ex As Exception
            objCVDataObjectClass = Nothing
            strLVErrMsg = ex.Message
            cfGetProductGeneralParams = ""

        Finally
        End Try

    End Function

    ''' <summary>
    ''' Moves the open rejection rows of a reference number to a new map proposal; it returns 0
    ''' without setting strLVErrMsg when there are no open rows.
    ''' </summary>
    Public Function cfUpdateRejectionMapNodeValue(ByVal numLVReferenceNumber As Decimal, ByVal strLVMapProposalNum As String, ByRef strLVErrMsg As String) As Integer

        'Function to update map proposal in node value and CF transaction type
        Dim strLVQuery As String
        Dim strLVInsertQuery As String
        Dim dtrLVRow As DataRow

        Try
            objCVDataObjectClass = New DataObjectClass
            objCVDataObjectClass.BeginTransaction()

            'check whether open rejection details on the node exists or not
            strLVQuery = "Select count(1) CNT from INS.CNFGTR_MAN_SYS_REJECT_DTLS where (DAT_REJECT_CLOSE_DATE= '' OR DAT_REJECT_CLOSE_DATE IS NULL) AND (TXT_REJECT_CLOSE_USER_ID = '' OR TXT_REJECT_CLOSE_USER_ID IS NULL) and NUM_REFERENCE_NUMBER=" & numLVReferenceNumber

            ' The count and the update run inside one transaction, so the check and the change are
            ' committed or rolled back together.
            dtrLVRow = objCVDataObjectClass.getSQLDataRow(strLVQuery)
            If Not IsNothing(dtrLVRow) Then
                ' With a count of 3, all three open rows get the new proposal and the function
                ' commits and returns 1; with a count of 0 it rolls back and returns 0.
                If (dtrLVRow.Item("CNT") > 0) Then
                    strLVInsertQuery = "update INS.CNFGTR_MAN_SYS_REJECT_DTLS set TXT_MAP_PROPOSAL = '" & Replace(strLVMapProposalNum, "'", "''") & "' where NUM_REFERENCE_NUMBER = " & numLVReferenceNumber & " AND (DAT_REJECT_CLOSE_DATE= '' OR DAT_REJECT_CLOSE_DATE IS NULL) AND (TXT_REJECT_CLOSE_USER_ID = '' OR TXT_REJECT_CLOSE_USER_ID IS NULL) "
                    objCVDataObjectClass.ExecuteSQL(strLVInsertQuery)

                    If objCVDataObjectClass.ErrorMessage <> "" Then
                        objCVDataObjectClass.RollBackTransaction()
                        strLVErrMsg = objCVDataObjectClass.ErrorMessage
                        cfUpdateRejectionMapNodeValue = False
                        Exit Function
                    End If
                Else
                    objCVDataObjectClass.RollBackTransaction()
                    cfUpdateRejectionMapNodeValue = False
                    Exit Function
                End If
            Else
                objCVDataObjectClass.RollBackTransaction()
                cfUpdateRejectionMapNodeValue = False
                Exit Function
            End If

            objCVDataObjectClass.CommitTransaction()
            cfUpdateRejectionMapNodeValue = 1
        Catch ex As Exception
            objCVDataObjectClass.RollBackTransaction()
            strLVErrMsg = ex.Message
            objCVDataObjectClass = Nothing
            cfUpdateRejectionMapNodeValue = False
        Finally
            objCVDataObjectClass = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Calls the same database function as getRiskSerialTemp but through the caller's
    ''' getProcArrayList with typed Oracle parameters; with no object supplied it returns 0.
    ''' </summary>
    Public Function getRiskSerial(ByVal Reference_typ As Object, ByRef msg As String, Optional ByRef objObject As Object = Nothing) As Integer
        'Purpose: get no. of risk to Identify transaction type [ fresh, renewal]
        'date: 15 feb 2006

        Dim objDateClass As New Datedll.DateClass

        If Not IsNothing(objObject) Then
            Dim objArrayList As ArrayList
            Dim result As Integer
            ' A VB array bound of 3 gives four slots, 0 to 3, one per procedure argument or
            ' result.
            Dim objParam(3) As OracleParameter
            objParam(0) = New OracleParameter("num_reference_number", OracleType.Number)
            objParam(1) = New OracleParameter("dat_reference_date", OracleType.DateTime)
            objParam(2) = New OracleParameter("E_MSG", OracleType.VarChar, 50)
            ' The message output is sized at 50 characters for the procedure's output.
            objParam(3) = New OracleParameter("result", OracleType.Number)

            Try
                objParam(0).Direction = ParameterDirection.Input
                objParam(0).Value = Reference_typ.REFERENCE_NUM
                objParam(1).Direction = ParameterDirection.Input
                objParam(1).Value = DateTime.ParseExact(objDateClass.FormatString(Reference_typ.REFERENCE_DATE, "dd/MM/yyyy"), "dd/MM/yyyy", Nothing)
                objParam(2).Direction = ParameterDirection.Output
                ' The return value is declared as ReturnValue, and its result comes back as the
                ' second item of the list read below.
                objParam(3).Direction = ParameterDirection.ReturnValue

                objArrayList = objObject.getProcArrayList("CNFGTR_GET_RISK_SERIAL", objParam)
                msg = IIf(IsDBNull(objArrayList(0)), "", objArrayList(0))
                ' An "NA" result maps to 0; any other value is converted to Integer, and a
                ' non-numeric one throws and yields -1.
                result = IIf(objArrayList(1) = "NA", 0, objArrayList(1))
                getRiskSerial = result
            Catch ex As Exception
                ' Unlike getRiskSerialTemp, msg is left unchanged here when an exception occurs.
                getRiskSerial = -1
            Finally
                objParam = Nothing
            End Try
        End If

    End Function

    ''' <summary>
    ''' Records the link between a new and an old reference with a status and a premium value
    ''' through Insert_Trans_MAP; it returns 0 on success and -1 on failure, with the reason in
    ''' E_MSG.
    ''' </summary>
    Public Function SaveTransMap(ByVal ReferenceNo As String, ByVal Old_ReferenceNo As String, ByVal Status As String, Optional ByRef objObject As Object = Nothing, Optional ByRef E_MSG As String = "", Optional ByVal Renewal_Premium As Integer = 0) As Integer

        Dim objDateClass As New Datedll.DateClass
        Dim objArrayList As ArrayList
        ' Five slots, 0 to 4: four inputs followed by the error-message output.
        Dim objParam(4) As OracleParameter
        Try
            If Not IsNothing(objObject) Then
                objParam(0) = New OracleParameter("i_Txt_New_id", OracleType.VarChar, 20)
                objParam(1) = New OracleParameter("i_Txt_Parent_id", OracleType.VarChar, 20)
                objParam(2) = New OracleParameter("i_Txt_Status", OracleType.VarChar, 20)
                objParam(3) = New OracleParameter("i_Num_ER", OracleType.Number, 15)
                objParam(4) = New OracleParameter("o_Txt_ErrM", OracleType.VarChar, 100)

                objParam(0).Direction = ParameterDirection.Input
                objParam(0).Value = ReferenceNo
                objParam(1).Direction = ParameterDirection.Input
                objParam(1).Value = Old_ReferenceNo
                objParam(2).Direction = ParameterDirection.Input
                objParam(2).Value = Status
                objParam(3).Direction = ParameterDirection.Input
                objParam(3).Value = Renewal_Premium
                objParam(4).Direction = ParameterDirection.Output

                ' The first item of the returned list is taken as the o_Txt_ErrM output value.
                objArrayList = objObject.getProcArrayList("Insert_Trans_MAP", objParam)

                E_MSG = IIf(IsDBNull(objArrayList(0)), "", objArrayList(0))

                ' An empty message or the literal "NA" both mean success; any other text is
                ' treated as a procedure error and returned in E_MSG.
                If E_MSG.Length = 0 Or E_MSG = "NA" Then
                    Return 0
                Else
                    Return -1
                End If
            End If
            ' Reached only when no object was supplied, so the function returns 0 without calling
            ' the procedure, which looks the same as success.
            Exit Function
        Catch ex As Exception
            ' The exception text overwrites any message the caller passed in through E_MSG.
            E_MSG = ex.Message
            Return -1
        Finally

        End Try

    End Function

End Class
