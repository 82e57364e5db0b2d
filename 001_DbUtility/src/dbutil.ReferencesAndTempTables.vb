' Allocates reference numbers, fetches product data and moves reference data between main and
' temporary tables by calling Oracle stored procedures and one anonymous PL/SQL block. The
' reference and temp-table methods share one pattern. Each builds an OracleParameter array, opens
' a transaction on a fresh DataObjectClass, runs a single procedure through getProcArrayList and
' commits. A failure is turned into a rollback plus Nothing or False, so callers must check the
' return value rather than catch exceptions. FetchData instead works on a database object the
' caller supplies: it clears that object's parameter collection, binds parameters, executes the
' block and copies the outputs back through its ByRef arguments.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Messaging
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Array
Imports System.String
Imports System.Exception
Imports System.Runtime.InteropServices.Marshal
Imports System.Web.HttpContext

Imports System.Security.Cryptography
Imports city = System.Globalization.CultureInfo
Imports System.Web.Mail
Imports System.Web.UI.WebControls
Imports System.Web
Imports System.Web.Security
Imports System.Security
Imports System.Security.Util
Imports CrystalDecisions.CrystalReports.Engine

Imports DBUTIL
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Xml.XPath
Imports System.Data.OracleClient


Partial Public Class dbutil

#Region "Fetch Data from Bussiness Layer plugin"

    ''' <summary>
    '''      DESC of FetchData Method
    '''      Fetch Data from Bussiness Layer plugin
    '''      Calls subs: objCVOraDatabase.ExecuteSQL
    '''      Methods called : None
    ''' </summary>
    ''' <param name="ProductIndex">Product Index</param>
    ''' <param name="NTAB">Result</param>
    ''' <param name="REFERENCE_IN">reference Number</param>
    ''' <param name="RETCOUNT">Result Count</param>
    ''' <param name="E_MSG">Error Message If any</param>
    ''' <param name="objCVOraDatabase">reference of Class Used to Executed the Query</param>
    Public Function FetchData(ByRef ProductIndex As String, ByRef NTAB As Object, ByRef REFERENCE_IN As Object, ByRef RETCOUNT As Object, ByRef E_MSG As String, ByRef objCVOraDatabase As Object) As Object

        Dim m_dblResult As Object
        Dim strQuery As String
        'to  remove Existing Parameter if any
        Dim IteratorIndex As Integer

        ' ProductIndex is pasted into the PL/SQL text as part of a function name, so it is checked
        ' before anything is bound. A value of Nothing passes the check and concatenates as an
        ' empty string, giving a call to plain FN_FETCH_.
        If Not IsOracleNameFragment(ProductIndex) Then
            Throw New ArgumentException("Product index is not a valid function name suffix.", "ProductIndex")
        End If

        ' Removal runs by index from the last entry down to zero, so each removal leaves the
        ' remaining indexes valid; with three parameters the loop removes 2, then 1, then 0.
        IteratorIndex = objCVOraDatabase.Parameters.Count
        Do While IteratorIndex <> 0
            IteratorIndex = IteratorIndex - 1
            objCVOraDatabase.Parameters.Remove(IteratorIndex)
        Loop
        ''End here..
        'addd in parameter
        objCVOraDatabase.Parameters.Add("NTAB", DBNull.Value, 2, 248, "INS.NTAB_TYP")
        ' The names given here must match the bind variables in the block built below. NTAB is
        ' seeded with DBNull and only read back after execution.
        objCVOraDatabase.Parameters.Add("REFERENCE_IN", REFERENCE_IN, 1, 108, "INS.REFERENCE_TYP")
        objCVOraDatabase.Parameters.Add("RETCOUNT", RETCOUNT, 2, 2)
        objCVOraDatabase.Parameters.Add("E_MSG", E_MSG, 2, 1)
        ' "result" receives the function's return value through ":result := " in the block,
        ' separately from the four bound arguments.
        objCVOraDatabase.Parameters.Add("result", 0, 2)
        objCVOraDatabase.Parameters("result").serverType = 2

        ' For ProductIndex "MOTOR" the text becomes "declare result Number; Begin :result :=
        ' FN_FETCH_MOTOR(:NTAB, :REFERENCE_IN, :RETCOUNT, :E_MSG); end;".
        strQuery = "declare result Number; " & _
                     "Begin :result := " & _
                     "FN_FETCH_" & ProductIndex & "(:NTAB, " & _
                     ":REFERENCE_IN, " & _
                     ":RETCOUNT, " & _
                     ":E_MSG); end;"

        'executing query
        objCVOraDatabase.ExecuteSQL(strQuery)
        'getting out variables
        NTAB = objCVOraDatabase.Parameters("NTAB").Value
        ' A null RETCOUNT comes back as 0 and a null E_MSG as String.Empty. VB's IIf evaluates
        ' both branches before choosing, which is harmless here because both are plain reads of
        ' the same value.
        RETCOUNT = IIf(IsDBNull(objCVOraDatabase.Parameters("RETCOUNT").Value), 0, objCVOraDatabase.Parameters("RETCOUNT").Value)
        E_MSG = IIf(IsDBNull(objCVOraDatabase.Parameters("E_MSG").Value), String.Empty, objCVOraDatabase.Parameters("E_MSG").Value)

        ' Outputs are removed only after they are copied, so a successful call leaves the shared
        ' collection empty. If ExecuteSQL throws, these removals never run, and the clearing loop
        ' at the start of the next call removes the leftovers.
        objCVOraDatabase.Parameters.Remove("NTAB")
        objCVOraDatabase.Parameters.Remove("REFERENCE_IN")
        objCVOraDatabase.Parameters.Remove("RETCOUNT")
        objCVOraDatabase.Parameters.Remove("E_MSG")


        'get Result
        m_dblResult = objCVOraDatabase.Parameters("result").Value
        objCVOraDatabase.Parameters.Remove("result")
        ' The function's numeric result is returned as Object. Its meaning is set by the FN_FETCH_
        ' function, not by this code.
        Return m_dblResult
    End Function

    ''' <summary>
    ''' Accepts only letters, digits, underscore, dollar and hash; for example "AB_1" passes and
    ''' "AB-1" fails at the hyphen. Char.IsLetterOrDigit also accepts non-ASCII letters and digits.
    ''' Nothing and the empty string both return True.
    ''' </summary>
    Private Shared Function IsOracleNameFragment(ByVal value As String) As Boolean
        If value Is Nothing Then Return True
        For Each ch As Char In value
            If Not (Char.IsLetterOrDigit(ch) OrElse ch = "_"c OrElse ch = "$"c OrElse ch = "#"c) Then
                Return False
            End If
        Next
        Return True
    End Function

#End Region

#Region "Get Reference No"

    ' Begin TRY/CATCH BLOCK to retrieve reference no. data to database       
    Public Function GetReference() As ArrayList

        Dim oDataObjClass As DataObjectClass
        ' VB array bounds are inclusive, so (3) gives four slots, 0 to 3. The position of each
        ' parameter matters because the returned list is read by index.
        Dim apOraParams(3) As OracleParameter

        'Arraylist to hold the return value from the procedure
        Dim arrListReturn As ArrayList

        '"TRANS_NO"
        apOraParams(0) = New OracleParameter("TRANS_NO", OracleType.Number)
        '"TRANS_DATE"
        apOraParams(1) = New OracleParameter("TRANS_DATE", OracleType.DateTime)
        '"E_Msg"
        apOraParams(2) = New OracleParameter("E_Msg", OracleType.VarChar, 200)
        '"Result"
        apOraParams(3) = New OracleParameter("Result", OracleType.Number)
        Try
            'Instantiate a New class instance
            oDataObjClass = New DataObjectClass

            ' The transaction opened here is closed on every path, by commit after the call or by
            ' rollback in the Catch.
            oDataObjClass.BeginTransaction()

            '"TRANS_NO"
            apOraParams(0).Direction = ParameterDirection.Output
            '"TRANS_DATE"
            apOraParams(1).Direction = ParameterDirection.Output
            '"E_Msg"
            apOraParams(2).Direction = ParameterDirection.Output
            '"Result"
            apOraParams(3).Direction = ParameterDirection.ReturnValue
            ' The procedure fills TRANS_NO, TRANS_DATE and E_Msg, and returns a status in Result.
            arrListReturn = oDataObjClass.getProcArrayList("CNFGTR_TRANS_ID_DAT", apOraParams)
            oDataObjClass.CommitTransaction()

            ' Only a status of exactly 1 at list index 3 returns the list. Any other value returns
            ' Nothing, and the E_Msg text in the list is lost to the caller.
            If arrListReturn(3) = 1 Then
                GetReference = arrListReturn
            Else
                GetReference = Nothing
            End If

        Catch objException As Exception
            ' The exception is swallowed and not rethrown; Nothing is the only sign of failure,
            ' which makes it look the same as a non-1 status.
            oDataObjClass.RollBackTransaction()
            GetReference = Nothing
        Finally
            ' Clearing the locals releases references only; the list already assigned as the
            ' return value is not affected.
            oDataObjClass = Nothing
            apOraParams = Nothing
        End Try

    End Function

    ' Begin TRY/CATCH BLOCK to retrieve reference no. with product's index     
    Public Function GetReference(ByRef ProductIndex As String) As ArrayList

        Dim oDataObjClass As DataObjectClass
        ' This overload calls the same CNFGTR_TRANS_ID_DAT procedure as the parameterless one but
        ' adds a fifth, input-only PROD_INDX. The ByRef ProductIndex is read and never written
        ' back.
        Dim apOraParams(4) As OracleParameter

        'Arraylist to hold the return value from the procedure
        Dim arrListReturn As ArrayList

        '"TRANS_NO"
        apOraParams(0) = New OracleParameter("TRANS_NO", OracleType.Number)
        '"TRANS_DATE"
        apOraParams(1) = New OracleParameter("TRANS_DATE", OracleType.DateTime)
        '"E_Msg"
        apOraParams(2) = New OracleParameter("E_Msg", OracleType.VarChar, 200)
        '"Result"
        apOraParams(3) = New OracleParameter("Result", OracleType.Number)
        '"PROD_INDX"
        apOraParams(4) = New OracleParameter("PROD_INDX", OracleType.VarChar)
        Try
            'Instantiate a New class instance
            oDataObjClass = New DataObjectClass

            oDataObjClass.BeginTransaction()

            '"TRANS_NO"
            apOraParams(0).Direction = ParameterDirection.Output
            '"TRANS_DATE"
            apOraParams(1).Direction = ParameterDirection.Output
            '"E_Msg"
            apOraParams(2).Direction = ParameterDirection.Output
            '"Result"
            apOraParams(3).Direction = ParameterDirection.ReturnValue
            '"PROD_INDX"
            apOraParams(4).Direction = ParameterDirection.Input
            ' PROD_INDX is declared VarChar without a size, so the product index is bound as a
            ' plain string.
            apOraParams(4).Value = ProductIndex
            arrListReturn = oDataObjClass.getProcArrayList("CNFGTR_TRANS_ID_DAT", apOraParams)
            oDataObjClass.CommitTransaction()

            ' Result still sits at index 3 because PROD_INDX was appended after it, leaving the
            ' first four positions as in the parameterless overload.
            If arrListReturn(3) = 1 Then
                GetReference = arrListReturn
            Else
                GetReference = Nothing
            End If

        Catch objException As Exception
            oDataObjClass.RollBackTransaction()
            GetReference = Nothing
        Finally
            oDataObjClass = Nothing
            apOraParams = Nothing
        End Try

    End Function

    ' Begin TRY/CATCH BLOCK to retrieve reference no. with product's index     
    Public Function GetReferenceForQuatation(ByRef ProductIndex As String) As ArrayList

        Dim oDataObjClass As DataObjectClass
        ' Unlike GetReference, TRANS_NO is declared VarChar(20) here, so the reference comes back
        ' as text of up to 20 characters rather than a number. The procedure called is
        ' CNFGTR_TRANS_ID_DAT_QUATATION.
        Dim apOraParams(4) As OracleParameter

        'Arraylist to hold the return value from the procedure
        Dim arrListReturn As ArrayList

        '"TRANS_NO"
        apOraParams(0) = New OracleParameter("TRANS_NO", OracleType.VarChar, 20)
        '"TRANS_DATE"
        apOraParams(1) = New OracleParameter("TRANS_DATE", OracleType.DateTime)
        '"E_Msg"
        apOraParams(2) = New OracleParameter("E_Msg", OracleType.VarChar, 200)
        '"Result"
        apOraParams(3) = New OracleParameter("Result", OracleType.Number)
        '"PROD_INDX"
        apOraParams(4) = New OracleParameter("PROD_INDX", OracleType.VarChar)
        Try
            'Instantiate a New class instance
            oDataObjClass = New DataObjectClass

            oDataObjClass.BeginTransaction()

            '"TRANS_NO"
            apOraParams(0).Direction = ParameterDirection.Output
            '"TRANS_DATE"
            apOraParams(1).Direction = ParameterDirection.Output
            '"E_Msg"
            apOraParams(2).Direction = ParameterDirection.Output
            '"Result"
            apOraParams(3).Direction = ParameterDirection.ReturnValue
            '"PROD_INDX"
            apOraParams(4).Direction = ParameterDirection.Input
            apOraParams(4).Value = ProductIndex
            arrListReturn = oDataObjClass.getProcArrayList("CNFGTR_TRANS_ID_DAT_QUATATION", apOraParams)
            oDataObjClass.CommitTransaction()

            ' Success is again a status of 1 at index 3; a failed status and an exception both
            ' return Nothing.
            If arrListReturn(3) = 1 Then
                GetReferenceForQuatation = arrListReturn
            Else
                GetReferenceForQuatation = Nothing
            End If

        Catch objException As Exception
            oDataObjClass.RollBackTransaction()
            GetReferenceForQuatation = Nothing
        Finally
            oDataObjClass = Nothing
            apOraParams = Nothing
        End Try

    End Function

    ' Begin TRY/CATCH BLOCK to retrieve reference no. with product's index     
    Public Function GetReferenceForDeclaration(ByRef ProductIndex As String) As ArrayList

        Dim oDataObjClass As DataObjectClass
        ' Same layout as GetReferenceForQuatation, including the VarChar(20) TRANS_NO, but it
        ' calls CNFGTR_TRANS_ID_DECLARATION.
        Dim apOraParams(4) As OracleParameter

        'Arraylist to hold the return value from the procedure
        Dim arrListReturn As ArrayList

        '"TRANS_NO"
        apOraParams(0) = New OracleParameter("TRANS_NO", OracleType.VarChar, 20)
        '"TRANS_DATE"
        apOraParams(1) = New OracleParameter("TRANS_DATE", OracleType.DateTime)
        '"E_Msg"
        apOraParams(2) = New OracleParameter("E_Msg", OracleType.VarChar, 200)
        '"Result"
        apOraParams(3) = New OracleParameter("Result", OracleType.Number)
        '"PROD_INDX"
        apOraParams(4) = New OracleParameter("PROD_INDX", OracleType.VarChar)
        Try
            'Instantiate a New class instance
            oDataObjClass = New DataObjectClass

            oDataObjClass.BeginTransaction()

            '"TRANS_NO"
            apOraParams(0).Direction = ParameterDirection.Output
            '"TRANS_DATE"
            apOraParams(1).Direction = ParameterDirection.Output
            '"E_Msg"
            apOraParams(2).Direction = ParameterDirection.Output
            '"Result"
            apOraParams(3).Direction = ParameterDirection.ReturnValue
            '"PROD_INDX"
            apOraParams(4).Direction = ParameterDirection.Input
            apOraParams(4).Value = ProductIndex
            arrListReturn = oDataObjClass.getProcArrayList("CNFGTR_TRANS_ID_DECLARATION", apOraParams)
            oDataObjClass.CommitTransaction()

            ' The index-3 status check depends on Result staying the fourth parameter in the array
            ' above.
            If arrListReturn(3) = 1 Then
                GetReferenceForDeclaration = arrListReturn
            Else
                GetReferenceForDeclaration = Nothing
            End If

        Catch objException As Exception
            oDataObjClass.RollBackTransaction()
            GetReferenceForDeclaration = Nothing
        Finally
            oDataObjClass = Nothing
            apOraParams = Nothing
        End Try

    End Function


    ' Begin TRY/CATCH BLOCK to retrieve reference no. with product's index     
    Public Function GetReferenceForRenewal(ByVal ProductIndex As String) As ArrayList

        Dim oDataObjClass As DataObjectClass
        ' This variant has no TRANS_DATE, so the array holds four parameters. Each later one moves
        ' up a slot, and Result becomes index 2.
        Dim apOraParams(3) As OracleParameter

        'Arraylist to hold the return value from the procedure
        Dim arrListReturn As ArrayList

        '"TRANS_NO"
        apOraParams(0) = New OracleParameter("TRANS_NO", OracleType.VarChar, 20)

        '"E_Msg"
        apOraParams(1) = New OracleParameter("E_Msg", OracleType.VarChar, 200)
        '"Result"
        apOraParams(2) = New OracleParameter("Result", OracleType.Number)
        '"PROD_INDX"
        apOraParams(3) = New OracleParameter("PROD_INDX", OracleType.VarChar)
        Try
            'Instantiate a New class instance
            oDataObjClass = New DataObjectClass

            oDataObjClass.BeginTransaction()

            '"TRANS_NO"
            apOraParams(0).Direction = ParameterDirection.Output

            '"E_Msg"
            apOraParams(1).Direction = ParameterDirection.Output
            '"Result"
            apOraParams(2).Direction = ParameterDirection.ReturnValue
            '"PROD_INDX"
            apOraParams(3).Direction = ParameterDirection.Input
            apOraParams(3).Value = ProductIndex
            arrListReturn = oDataObjClass.getProcArrayList("CNFGTR_TRANS_ID_RENEWAL_NOTICE", apOraParams)
            oDataObjClass.CommitTransaction()

            ' The status is read from index 2, matching the shorter parameter list; reading index
            ' 3 here would test PROD_INDX instead.
            If arrListReturn(2) = 1 Then
                GetReferenceForRenewal = arrListReturn
            Else
                GetReferenceForRenewal = Nothing
            End If

        Catch objException As Exception
            oDataObjClass.RollBackTransaction()
            GetReferenceForRenewal = Nothing
        Finally
            oDataObjClass = Nothing
            apOraParams = Nothing
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns True when insert_temp_values completes and commits, and False after a rollback on
    ''' any exception. strModeOfOperation defaults to an empty string rather than Nothing.
    ''' </summary>
    Public Function FetchFromMainToTempTable(ByVal strLVRefNo As String, ByVal dateLVRefDate As Date, Optional ByVal strModeOfOperation As String = "") As Boolean
        Dim objdataobj As DataObjectClass
        Dim aparams(3) As OracleParameter
        aparams(0) = New OracleParameter("vReference_no", OracleType.Number)
        aparams(1) = New OracleParameter("vReference_date", OracleType.DateTime)
        aparams(2) = New OracleParameter("vModeOfOperation", OracleType.VarChar, 100)
        aparams(3) = New OracleParameter("vEndorsementSubType", OracleType.VarChar, 100)

        Try
            objdataobj = New DataObjectClass
            objdataobj.BeginTransaction()
            aparams(0).Direction = ParameterDirection.Input
            ' A string is assigned to a Number parameter, and the conversion happens when the
            ' command runs. Any conversion error raised by getProcArrayList is caught below and
            ' reported as False.
            aparams(0).Value = strLVRefNo

            aparams(1).Direction = ParameterDirection.Input
            aparams(1).Value = dateLVRefDate

            aparams(2).Direction = ParameterDirection.Input
            aparams(2).Value = strModeOfOperation

            aparams(3).Direction = ParameterDirection.Input
            ' A missing, empty or whitespace-only EndorsementSubType is sent as Nothing. OrElse
            ' stops before Trim when the value is Nothing, so Trim is never called on a null
            ' reference.
            aparams(3).Value = IIf(IsNothing(EndorsementSubType) OrElse EndorsementSubType.Trim = "", Nothing, EndorsementSubType)
            ' The returned list is discarded. Success means only that no exception reached the
            ' Catch, not that the procedure reported a status.
            objdataobj.getProcArrayList("insert_temp_values", aparams)
            objdataobj.CommitTransaction()
            Return True
        Catch Exp As Exception
            objdataobj.RollBackTransaction()
            Return False
        Finally
            objdataobj = Nothing
            aparams = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Mirrors FetchFromMainToTempTable but with only the reference number and date, and it calls
    ''' insert_to_temp_from_tab; True means the call completed and committed.
    ''' </summary>
    Public Function FetchFromTabToTempForRiskFetch(ByVal strLVRefNo As String, ByVal dateLVRefDate As Date) As Boolean
        Dim objdataobj As DataObjectClass
        Dim aparams(1) As OracleParameter
        aparams(0) = New OracleParameter("vReference_no", OracleType.Number)
        aparams(1) = New OracleParameter("vReference_date", OracleType.DateTime)

        Try
            objdataobj = New DataObjectClass
            objdataobj.BeginTransaction()
            aparams(0).Direction = ParameterDirection.Input
            aparams(0).Value = strLVRefNo

            aparams(1).Direction = ParameterDirection.Input
            aparams(1).Value = dateLVRefDate
            objdataobj.getProcArrayList("insert_to_temp_from_tab", aparams)
            objdataobj.CommitTransaction()
            Return True
        Catch Exp As Exception
            objdataobj.RollBackTransaction()
            Return False
        Finally
            objdataobj = Nothing
            aparams = Nothing
        End Try
    End Function


    ''' <summary>
    ''' Removes rows from the temporary data through remove_from_temp for one reference and block.
    ''' The block id arrives as a string and is bound to a Number parameter.
    ''' </summary>
    Public Function RemoveFromTempTableForRiskClear(ByVal strLVRefNo As String, ByVal dateLVRefDate As Date, ByVal strLVBlkID As String) As Boolean
        Dim objdataobj As DataObjectClass
        Dim aparams(2) As OracleParameter
        aparams(0) = New OracleParameter("vReference_no", OracleType.Number)
        aparams(1) = New OracleParameter("vReference_date", OracleType.DateTime)
        aparams(2) = New OracleParameter("vBlock_ID", OracleType.Number)

        Try
            objdataobj = New DataObjectClass
            objdataobj.BeginTransaction()
            aparams(0).Direction = ParameterDirection.Input
            aparams(0).Value = strLVRefNo

            aparams(1).Direction = ParameterDirection.Input
            aparams(1).Value = dateLVRefDate

            aparams(2).Direction = ParameterDirection.Input
            aparams(2).Value = strLVBlkID

            ' As in the other temp-table methods, any exception rolls back the transaction and the
            ' caller gets False.
            objdataobj.getProcArrayList("remove_from_temp", aparams)
            objdataobj.CommitTransaction()
            Return True
        Catch Exp As Exception
            objdataobj.RollBackTransaction()
            Return False
        Finally
            objdataobj = Nothing
            aparams = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Unlike the other temp-table methods, this one converts the reference number itself before
    ''' binding it for Proc_uw_for_uneven_page_unload.
    ''' </summary>
    Public Function RemoveDataFromTemporaryTable(ByVal strLVRefNo As String, ByVal dateLVRefDate As Date) As Boolean
        Dim objdataobj As DataObjectClass
        Dim aparams(1) As OracleParameter
        aparams(0) = New OracleParameter("vReference_no", OracleType.Number)
        aparams(1) = New OracleParameter("vReference_date", OracleType.DateTime)

        Try
            objdataobj = New DataObjectClass
            objdataobj.BeginTransaction()
            aparams(0).Direction = ParameterDirection.Input
            ' CLng runs inside the Try, so a non-numeric or overflowing reference number leads to
            ' a rollback and False. A fractional string is rounded, for example "12.6" becomes 13
            ' and "12.5" becomes 12, because CLng rounds halves to even.
            aparams(0).Value = CLng(strLVRefNo)

            aparams(1).Direction = ParameterDirection.Input
            aparams(1).Value = dateLVRefDate
            ' The procedure's output list is ignored; True means only that the call and the commit
            ' completed without an exception.
            objdataobj.getProcArrayList("Proc_uw_for_uneven_page_unload", aparams)
            objdataobj.CommitTransaction()
            Return True
        Catch Exp As Exception
            objdataobj.RollBackTransaction()
            Return False
        Finally
            objdataobj = Nothing
            aparams = Nothing
        End Try
    End Function



End Class
