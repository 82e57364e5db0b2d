' Wraps Oracle stored procedures and functions used in renewal work: cover ledger apportionment by
' section, a two-part log, lookups of previous reference numbers, risk serial updates, age
' recalculation and resetting block IDs in temp grid tables. Most methods build an OracleParameter
' array and pass it with a procedure name to a data object's getProcArrayList. They then read
' output values back by position from the returned ArrayList, while the lookups and block reset
' send SQL text through getSQLDataRow or ExecuteSQL. Option Strict Off lets the Object-typed data
' objects passed in by callers be called late bound. GetLastCompletedTransDetails, GetPrevRefNo,
' GetPrevRefNoService and UpdateThirdGridDataInRenewal reuse the class-level objCVDataObjectClass
' field, creating a new object in it on entry, and all but the first set it to Nothing on exit.
' InProcParameter is a plain holder for a parameter's name, object, package, type code, direction,
' value and minimum size.
Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Imports System.Web.HttpContext
Imports System.Web.UI.Page
Imports System.Web.HttpServerUtility
Imports System.Data.OracleClient
Imports MetaData

Partial Public Class dbutil

    ''' <summary>
    ''' Passes the reference, section and transaction values to INS.PROC_UPDATE_COVERWISE_LED_SEC
    ''' through the caller's data object and returns 1 on success, 0 otherwise. The string arguments
    ''' go into Number and DateTime parameters, so their text must be convertible when the procedure
    ''' is called.
    ''' </summary>
    Public Function SectionWiseCoverLDApportionment(ByVal strLVRefNo As String, ByVal strLVRefDate As String, ByVal strLVSection As String, ByVal strLVTransID As String, ByVal strLVTransDate As String, ByRef O_Msg As String, ByRef objLVDataObjectClass As Object) As Integer
        Dim pParam(6) As OracleParameter
        pParam(0) = New OracleParameter("i_reff_number", OracleType.Number)
        pParam(1) = New OracleParameter("i_reff_date", OracleType.DateTime)
        pParam(2) = New OracleParameter("i_sec_number", OracleType.Number)
        pParam(3) = New OracleParameter("i_trans_id", OracleType.Number)
        pParam(4) = New OracleParameter("i_trans_date", OracleType.DateTime)
        pParam(5) = New OracleParameter("o_retval", OracleType.Number)
        pParam(6) = New OracleParameter("o_msg", OracleType.VarChar, 4000)

        Try
            pParam(0).Direction = ParameterDirection.Input
            pParam(0).Value = strLVRefNo

            pParam(1).Direction = ParameterDirection.Input
            pParam(1).Value = strLVRefDate

            pParam(2).Direction = ParameterDirection.Input
            pParam(2).Value = strLVSection

            pParam(3).Direction = ParameterDirection.Input
            pParam(3).Value = strLVTransID

            pParam(4).Direction = ParameterDirection.Input
            pParam(4).Value = strLVTransDate

            pParam(5).Direction = ParameterDirection.Output
            pParam(6).Direction = ParameterDirection.Output

            Dim lstrArrlist1 As ArrayList
            ' Element 1 of the returned list is read as the procedure's message; the o_retval
            ' output does not decide success.
            lstrArrlist1 = objLVDataObjectClass.getProcArrayList("INS.PROC_UPDATE_COVERWISE_LED_SEC", pParam)

            If objLVDataObjectClass.ErrorMessage = "" Then
                O_Msg = IIf(IsDBNull(lstrArrlist1(1)), "", lstrArrlist1(1))
            Else
                ' A data-object error replaces the procedure's message, so it also makes the
                ' result 0 in Finally.
                O_Msg = objLVDataObjectClass.ErrorMessage
            End If
        Catch ex As Exception
            SectionWiseCoverLDApportionment = 0
            O_Msg = ex.Message
        Finally
            ' The result is settled here for every path, and an empty message or the text "NA"
            ' counts as success. Example: "NA" clears O_Msg and returns 1, while any other text,
            ' including an exception message from Catch, returns 0 and leaves the text in O_Msg.
            If O_Msg = "" Or O_Msg = "NA" Then
                O_Msg = ""
                SectionWiseCoverLDApportionment = 1

            Else
                SectionWiseCoverLDApportionment = 0
            End If
            pParam = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Runs INS.BLAZE_LOG_XML and then INS.BLAZE_LOG_TAB with the same two references and user
    ''' through one new data object. Each call succeeds when its first output reads "1", and the
    ''' method returns 1 only if neither call reported anything else.
    ''' </summary>
    Public Function BlazeLog(ByVal ref1 As String, ByVal ref2 As String, ByVal usrid As String) As Integer
        Dim lvarArrList1 As ArrayList
        Dim objLVDataObjectClass As New DataObjectClass()
        Dim strMsg As String = ""
        Dim strResult As String

        Dim pParam(3) As OracleParameter
        pParam(0) = New OracleParameter("i_ref_num1", OracleType.VarChar, 30)
        pParam(1) = New OracleParameter("i_ref_num2", OracleType.VarChar, 30)
        pParam(2) = New OracleParameter("i_usr", OracleType.VarChar, 100)
        pParam(3) = New OracleParameter("O_Msg", OracleType.VarChar, 100)

        pParam(0).Direction = ParameterDirection.Input
        pParam(0).Value = ref1

        pParam(1).Direction = ParameterDirection.Input
        pParam(1).Value = ref2

        pParam(2).Direction = ParameterDirection.Input
        pParam(2).Value = usrid

        pParam(3).Direction = ParameterDirection.Output

        lvarArrList1 = objLVDataObjectClass.getProcArrayList("INS.BLAZE_LOG_XML", pParam)
        If lvarArrList1.Count > 0 Then
            ' A null output becomes "Error" so it counts as a failure, while an empty list adds
            ' nothing to strMsg and so counts as success.
            strResult = IIf(IsDBNull(lvarArrList1(0)), "Error", lvarArrList1(0))
            If strResult <> "1" Then
                strMsg = strResult
            End If
        End If
        lvarArrList1.Clear()

        ' The second procedure gets its own parameter array, built with the same names, sizes and
        ' values as the first.
        Dim pParam1(3) As OracleParameter
        pParam1(0) = New OracleParameter("i_ref_num1", OracleType.VarChar, 30)
        pParam1(1) = New OracleParameter("i_ref_num2", OracleType.VarChar, 30)
        pParam1(2) = New OracleParameter("i_usr", OracleType.VarChar, 100)
        pParam1(3) = New OracleParameter("O_Msg", OracleType.VarChar, 100)

        pParam1(0).Direction = ParameterDirection.Input
        pParam1(0).Value = ref1

        pParam1(1).Direction = ParameterDirection.Input
        pParam1(1).Value = ref2

        pParam1(2).Direction = ParameterDirection.Input
        pParam1(2).Value = usrid

        pParam1(3).Direction = ParameterDirection.Output

        lvarArrList1 = objLVDataObjectClass.getProcArrayList("INS.BLAZE_LOG_TAB", pParam1)
        If lvarArrList1.Count > 0 Then
            strResult = IIf(IsDBNull(lvarArrList1(0)), "Error", lvarArrList1(0))
            If strResult <> "1" Then
                ' Failure texts are appended with no separator. For example, "Error" from the
                ' first call and "X" from the second give "ErrorX", and any non-empty strMsg
                ' returns 0.
                strMsg &= strResult
            End If
        End If

        If strMsg <> "" Then
            Return 0
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Looks up the last completed transaction for a reference through
    ''' INS.CNFGTR_GET_PREV_REFNO_DTLS and returns a two-element array. When one exists it holds the
    ''' reference number and date as text, and when none exists it holds two empty strings. If the
    ''' call throws, element 0 holds the exception message, so callers cannot tell a message from a
    ''' number by position alone.
    ''' </summary>
    Public Function GetLastCompletedTransDetails(ByVal ReferenceNo As String) As String()

        Dim arrDtlFunArrLst As ArrayList
        Dim arrDtlFun(1) As String
        arrDtlFun(0) = ""
        arrDtlFun(1) = ""

        Dim IsTransExists As Boolean

        Dim pParam(2) As OracleParameter
        pParam(0) = New OracleParameter("i_REFNO", OracleType.Number)
        pParam(1) = New OracleParameter("o_REFNO", OracleType.Number)
        pParam(2) = New OracleParameter("o_DATE", OracleType.DateTime)

        Try
            pParam(0).Direction = ParameterDirection.Input
            pParam(0).Value = ReferenceNo

            pParam(1).Direction = ParameterDirection.Output
            pParam(2).Direction = ParameterDirection.Output

            ' The shared field gets a new data object, which stays assigned after the method
            ' returns.
            objCVDataObjectClass = New DataObjectClass
            arrDtlFunArrLst = objCVDataObjectClass.getProcArrayList("INS.CNFGTR_GET_PREV_REFNO_DTLS", pParam)

            ' If is needed rather than IIf for the outer test, because IIf evaluates every
            ' argument and comparing DBNull with 0 would throw. Null or 0 both mean no completed
            ' transaction; getProcArrayList reports both as "NA".
            IsTransExists = If(IsDBNull(arrDtlFunArrLst(0)) OrElse arrDtlFunArrLst(0) = "NA", False, IIf(arrDtlFunArrLst(0) <> 0, True, False))

            If IsTransExists = True Then
                ' Element 1 of the list holds the date output and is copied as text.
                arrDtlFun(0) = arrDtlFunArrLst(0)
                arrDtlFun(1) = (arrDtlFunArrLst(1))
            End If

            GetLastCompletedTransDetails = arrDtlFun

        Catch ex As Exception
            arrDtlFun(0) = ex.Message
            GetLastCompletedTransDetails = arrDtlFun
        Finally

            pParam = Nothing
            arrDtlFunArrLst = Nothing

        End Try

    End Function

    ''' <summary>
    ''' Calls the database function CNFGTR_GET_PREV_REFNO for RefNo with a select from dual and
    ''' returns the old reference number as text. Single quotes in RefNo are doubled so it stays
    ''' inside one SQL string literal, and either no row or a null value gives "".
    ''' </summary>
    Public Function GetPrevRefNo(ByVal RefNo As String) As String
        Dim drList As DataRow
        Dim strSql As String
        Dim strResult As String
        Try
            objCVDataObjectClass = New DataObjectClass
            strSql = "select CNFGTR_GET_PREV_REFNO('" & Replace(RefNo, "'", "''") & " ') as OLDREFNO from dual"
            drList = objCVDataObjectClass.getSQLDataRow(strSql)
            If Not IsNothing(drList) Then
                If IsDBNull(drList.Item("OLDREFNO")) Then
                    strResult = ""
                Else
                    strResult = CType(drList.Item("OLDREFNO"), String)
                End If

                drList = Nothing
            Else
                strResult = ""
            End If
            objCVDataObjectClass = Nothing
            Return strResult
        Catch ex As Exception
            objCVDataObjectClass = Nothing
            ' If the exception occurs before strResult is assigned, Nothing is returned rather
            ' than "".
            Return strResult
        End Try

    End Function
    ''' <summary>
    ''' Calls cnfgtr_update_risk_serial with the new and old reference numbers and the date through
    ''' the caller's data object, putting the E_MSG text in msg. It returns the function's numeric
    ''' result, 0 when the list reports "NA", and -1 on exception. If objObject is not supplied
    ''' nothing runs and the Integer default of 0 is returned, the same value as a 0 result.
    ''' </summary>
    Public Function updateRiskSerial(ByVal ReferenceNo As String, ByVal Old_ReferenceNo As String, ByVal ReferenceDate As Date, ByRef msg As String, Optional ByRef objObject As Object = Nothing) As Integer
        Dim provider As IFormatProvider
        Dim objdate As New Datedll.DateClass
        If Not IsNothing(objObject) Then
            Dim pParam(4) As OracleParameter


            pParam(0) = New OracleParameter("num_reference_number", OracleType.Number)
            pParam(1) = New OracleParameter("num_reference_number_old", OracleType.Number)
            pParam(2) = New OracleParameter("dat_reference_date", OracleType.DateTime)
            pParam(3) = New OracleParameter("E_MSG", OracleType.VarChar, 50)
            pParam(4) = New OracleParameter("result", OracleType.Number)

            Try
                pParam(0).Direction = ParameterDirection.Input
                pParam(0).Value = ReferenceNo

                pParam(1).Direction = ParameterDirection.Input
                pParam(1).Value = Old_ReferenceNo

                pParam(2).Direction = ParameterDirection.Input
                ' The date is formatted as dd/MM/yyyy and parsed back, so the time of day is
                ' dropped and midnight is sent. Because provider is Nothing, ParseExact uses the
                ' current culture's formatting data.
                pParam(2).Value = Date.ParseExact(objdate.FormatString(ReferenceDate, "dd/MM/yyyy"), "dd/MM/yyyy", provider)

                pParam(3).Direction = ParameterDirection.Output

                ' The procedure's function result comes back as element 1 of the list and the
                ' E_MSG text as element 0. getProcArrayList reports a result of 0 as "NA".
                pParam(4).Direction = ParameterDirection.ReturnValue

                Dim lvarArrList1 As ArrayList
                lvarArrList1 = objObject.getProcArrayList("cnfgtr_update_risk_serial", pParam)
                msg = IIf(IsDBNull(lvarArrList1(0)), "", lvarArrList1(0))
                ' Under Option Strict Off the element is converted to Integer implicitly; for
                ' example "3" gives 3, and non-numeric text other than "NA" throws and ends in -1.
                Dim result As Integer = IIf(lvarArrList1(1) = "NA", 0, lvarArrList1(1))
                Return result
            Catch ex As Exception
                Return -1
            Finally
                pParam = Nothing

            End Try
        End If
    End Function

    ''' <summary>
    ''' Same lookup as GetPrevRefNo, but through the database function pkg_Get_stat_NewToOld_Number.
    ''' The literal holds RefNo exactly with quotes doubled, and the same "" and Nothing results
    ''' apply.
    ''' </summary>
    Public Function GetPrevRefNoService(ByVal RefNo As String) As String
        Dim drList As DataRow
        Dim strSql As String
        Dim strResult As String
        Try
            objCVDataObjectClass = New DataObjectClass
            strSql = "select pkg_Get_stat_NewToOld_Number('" & Replace(RefNo, "'", "''") & "') as OLDREFNO from dual"
            drList = objCVDataObjectClass.getSQLDataRow(strSql)
            If Not IsNothing(drList) Then
                If IsDBNull(drList.Item("OLDREFNO")) Then
                    strResult = ""
                Else
                    strResult = CType(drList.Item("OLDREFNO"), String)
                End If

                drList = Nothing
            Else
                strResult = ""
            End If
            objCVDataObjectClass = Nothing
            Return strResult
        Catch ex As Exception
            objCVDataObjectClass = Nothing
            Return strResult
        End Try
    End Function

    ''' <summary>
    ''' Runs INS.RENEWAL_AGE_CALCULATE in its own transaction on a new data object and returns True
    ''' only when that transaction commits. If the caller omits them, intBlkId defaults to 0 and
    ''' strModeOfOperation to "".
    ''' </summary>
    Public Function UpdateAgeThirdGridRenewal(ByVal strLVRefNo As String, ByVal dateLVRefDate As Date, Optional ByVal intBlkId As Integer = 0, Optional ByVal strModeOfOperation As String = "", Optional ByVal IsUpdateTab As Boolean = False) As Boolean
        Dim pParam(4) As OracleParameter

        pParam(0) = New OracleParameter("vReference_no", OracleType.Number)
        pParam(1) = New OracleParameter("vReference_date", OracleType.DateTime)
        pParam(2) = New OracleParameter("vBlkId", OracleType.Number)
        pParam(3) = New OracleParameter("vModeOfOperation", OracleType.VarChar, 100)
        pParam(4) = New OracleParameter("vIsUpdateTab", OracleType.Number)

        Dim objLVDataObjectClass As DataObjectClass
        Try
            objLVDataObjectClass = New DataObjectClass
            objLVDataObjectClass.BeginTransaction()

            pParam(0).Direction = ParameterDirection.Input
            pParam(0).Value = strLVRefNo

            pParam(1).Direction = ParameterDirection.Input
            pParam(1).Value = dateLVRefDate

            pParam(2).Direction = ParameterDirection.Input
            pParam(2).Value = intBlkId

            pParam(3).Direction = ParameterDirection.Input
            pParam(3).Value = strModeOfOperation

            pParam(4).Direction = ParameterDirection.Input
            ' The procedure takes a Number, so the flag is sent as 1 for True and 0 for False.
            If (IsUpdateTab = True) Then
                pParam(4).Value = 1
            Else
                pParam(4).Value = 0

            End If

            ' The returned list is ignored. An exception or an error reported by the data object
            ' makes this method return False.
            objLVDataObjectClass.getProcArrayList("INS.RENEWAL_AGE_CALCULATE", pParam)
            ' A reported error rolls back before returning, so nothing the procedure wrote is
            ' kept.
            If objLVDataObjectClass.ErrorMessage <> "" Then
                objLVDataObjectClass.RollBackTransaction()
                Return False
            End If
            objLVDataObjectClass.CommitTransaction()
            Return True
        Catch ex As Exception
            objLVDataObjectClass.RollBackTransaction()

            Return False
        Finally
            objLVDataObjectClass = Nothing
            pParam = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Resets blk_id to 0 in the two temp grid tables for rows that match the reference number,
    ''' date and given block. For example, intBlkID 3 turns rows with blk_id 3 into 0 and leaves
    ''' other blocks alone. Both updates share one transaction, so either both tables change or
    ''' neither does.
    ''' </summary>
    Public Function UpdateModifiedOrAddedBlockID(ByVal strLVRefNo As String, ByVal dateLVRefDate As Date, ByVal intBlkID As Integer) As Boolean
        Dim objLVDataObjectClass As New DataObjectClass()
        Dim lvarSql As String
        Try
            Try
                objLVDataObjectClass.BeginTransaction()
                ' CDec makes a non-numeric reference throw into the Catch, which rolls back. The
                ' date is written with the invariant culture so its text fits the DD/MM/YYYY
                ' HH24:MI:SS mask, and rows must match to the second.
                lvarSql = "UPDATE ins.CNFGTR_RISK_GRID_DETAIL_TEMP SET blk_id=0 where NUM_REFERENCE_NUMBER=" & CDec(strLVRefNo) & " and DAT_REFERENCE_DATE=TO_DATE('" & dateLVRefDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','DD/MM/YYYY HH24:MI:SS') and blk_id=" & intBlkID
                objLVDataObjectClass.ExecuteSQL(lvarSql)
                lvarSql = "UPDATE ins.CNFGTR_OTHERDTLS_GRID_TEMP SET blk_id=0 where NUM_REFERENCE_NUMBER=" & CDec(strLVRefNo) & " and DAT_REFERENCE_DATE=TO_DATE('" & dateLVRefDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','DD/MM/YYYY HH24:MI:SS') and blk_id=" & intBlkID
                objLVDataObjectClass.ExecuteSQL(lvarSql)
                objLVDataObjectClass.CommitTransaction()
                Return True
            Catch ex As Exception
                ' The inner Catch rolls back and returns False, and the outer Finally clears the
                ' reference on every path.
                objLVDataObjectClass.RollBackTransaction()
                objLVDataObjectClass = Nothing
                Return False
            End Try
        Finally
            objLVDataObjectClass = Nothing
        End Try

    End Function

    ''' <summary>
    ''' Only when the mode is "RENEWPOLICY", compared case-insensitively through ToUpper, does this
    ''' call INS.PROC_UPDATE_ThirdGridData in its own transaction. Any other mode returns False
    ''' without touching the database. StrModeofOperation must not be Nothing, since ToUpper is
    ''' called on it.
    ''' </summary>
    Public Function UpdateThirdGridDataInRenewal(ByVal strLVRefNo As String, ByVal dateLVRefDate As Date, ByVal strProductCode As String, ByVal StrModeofOperation As String) As Boolean

        If StrModeofOperation.ToUpper = "RENEWPOLICY" Then
            ' The shared field is assigned here and again inside Try, and Finally sets it to
            ' Nothing, so other methods cannot rely on it afterwards.
            objCVDataObjectClass = New DataObjectClass()

            Dim pParam(2) As OracleParameter
            pParam(0) = New OracleParameter("vReff_no", OracleType.Number)
            pParam(1) = New OracleParameter("vReff_Date", OracleType.DateTime)
            pParam(2) = New OracleParameter("vProductCode", OracleType.VarChar)

            Try
                objCVDataObjectClass = New DataObjectClass()
                Dim lvarArrlist1 As ArrayList
                objCVDataObjectClass.BeginTransaction()

                pParam(0).Direction = ParameterDirection.Input
                pParam(0).Value = strLVRefNo

                pParam(1).Direction = ParameterDirection.Input
                pParam(1).Value = dateLVRefDate

                pParam(2).Direction = ParameterDirection.Input
                pParam(2).Value = strProductCode

                lvarArrlist1 = objCVDataObjectClass.getProcArrayList("INS.PROC_UPDATE_ThirdGridData", pParam)
                ' Success means the data object reports no error text; the returned list is not
                ' examined.
                If objCVDataObjectClass.ErrorMessage = "" Then
                    objCVDataObjectClass.CommitTransaction()
                Else
                    Dim msg As String = objCVDataObjectClass.ErrorMessage
                    objCVDataObjectClass.RollBackTransaction()
                    Return False
                End If
            Catch ex As Exception
                objCVDataObjectClass.RollBackTransaction()
                Return False
            Finally
                objCVDataObjectClass = Nothing
                pParam = Nothing
            End Try

            ' Reached only after a commit, because the error and exception paths both return False
            ' first.
            Return True
        End If

        Return False

    End Function


End Class

''' <summary>
''' Class for model.
''' </summary>
Public Class InProcParameter
    ''' <summary>
    ''' Backing fields for the properties below; each property reads and writes its field with no
    ''' checks.
    ''' </summary>
    Private strParameterName As String
    Private strObjectName As String
    Private intParameterType As Integer
    Private intParameterDirection As Integer
    ''' <summary>
    ''' Backs the Value property and holds the parameter's value, not a type.
    ''' </summary>
    Private objParameterType As Object
    Private strPackageName As String
    ''' <summary>
    ''' MinimumSize reads 0 until it is set.
    ''' </summary>
    Private intMinimumSize As Integer = 0

    Public Property ParameterName() As String
        Get
            Return strParameterName
        End Get
        Set(ByVal Value As String)
            strParameterName = Value
        End Set
    End Property

    Public Property MinimumSize() As Integer
        Get
            Return intMinimumSize
        End Get
        Set(ByVal Value As Integer)
            intMinimumSize = Value
        End Set
    End Property

    Public Property ObjectName() As String
        Get
            Return strObjectName
        End Get
        Set(ByVal Value As String)
            strObjectName = Value
        End Set
    End Property

    ''' <summary>
    ''' DataType and Direction store plain integer codes; nothing in this class maps them to
    ''' OracleType or ParameterDirection.
    ''' </summary>
    Public Property DataType() As Integer
        Get
            Return intParameterType
        End Get
        Set(ByVal Value As Integer)
            intParameterType = Value
        End Set
    End Property

    Public Property PackageName() As String
        Get
            Return strPackageName
        End Get
        Set(ByVal Value As String)
            strPackageName = Value
        End Set
    End Property

    Public Property Value() As Object
        Get
            Return objParameterType
        End Get
        Set(ByVal Value As Object)
            objParameterType = Value
        End Set
    End Property

    Public Property Direction() As Integer
        Get
            Return intParameterDirection
        End Get
        Set(ByVal Value As Integer)
            intParameterDirection = Value
        End Set
    End Property
End Class
