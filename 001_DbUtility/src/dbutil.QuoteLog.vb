' Wraps four Oracle stored procedures that log quotation status changes, re-run a quote's log for
' the multi-reference case, and assign a quote to a user. Each method builds an array of
' OracleParameter objects whose last entry is an output message, then passes the procedure name
' and that array to the caller's objObject through its late-bound getProcArrayList. The first
' element of the returned list is read as the message. An empty, DBNull or "NA" message maps to 0.
' Any other text, or any exception, maps to -1 with the text in the ByRef E_MSG. The methods share
' no state, and each one returns 0 without calling anything when objObject is not supplied.
Imports System
Imports System.Data
Imports System.Data.SqlClient
Imports VB = Microsoft.VisualBasic
Imports ADODB
Imports System.Data.OleDb
Imports System.Web.HttpContext
Imports System.Web.HttpServerUtility
Imports System.Collections
Imports System.Resources
Imports System.Web
Imports Microsoft.VisualBasic.DateAndTime
Imports System.Data.OracleClient

Partial Public Class dbutil

    '---------------------------------------------------------------------------
    '   Created On  : 23.04.2008
    '   Description : this function will be used for updating USER STATUS ON QT LOG
    '   Parameters  : (All are INPUT PARAMETERS)
    '   Returns     : 0 for Success and -1 for Failure
    '---------------------------------------------------------------------------

    Public Function UpdateQTLog(ByVal ReferenceNo As String, ByVal Old_ReferenceNo As String, ByVal UserId As String, ByVal Status As String, ByVal Old_Status As String, ByVal Modifydate As String, Optional ByRef objObject As Object = Nothing, Optional ByRef E_MSG As String = "", Optional ByVal PropStatus As String = "A") As Integer

        ' The date helper is created before the Try, so an exception from its constructor reaches
        ' the caller instead of becoming -1.
        Dim objDate As New Datedll.DateClass
        Try
            ' With no data-access object, Exit Function returns the Integer default 0, the same
            ' value as success, and E_MSG keeps whatever the caller passed in.
            If IsNothing(objObject) Then
                Exit Function
            End If

            ' Declaring the bound as 7 gives eight slots, indexes 0 to 7, with the output message
            ' parameter last at index 7.
            Dim objOsParam(7) As OracleParameter
            Dim strSQLstring As String
            Dim objArrayList As ArrayList

            ' Quotation ids and statuses are sized at 20 characters, while the user id and the
            ' returned message get 100. The log date is typed DateTime, so it must be given a Date
            ' rather than a string.
            objOsParam(0) = New OracleParameter("i_Txt_Quotation_id", OracleType.VarChar, 20)
            objOsParam(1) = New OracleParameter("i_Txt_Parent_Quotation_id", OracleType.VarChar, 20)
            objOsParam(2) = New OracleParameter("i_Txt_Status", OracleType.VarChar, 20)
            objOsParam(3) = New OracleParameter("i_Txt_Old_Status", OracleType.VarChar, 20)
            objOsParam(4) = New OracleParameter("i_Dt_Log_Date", OracleType.DateTime)
            objOsParam(5) = New OracleParameter("i_Txt_User_id", OracleType.VarChar, 100)
            objOsParam(6) = New OracleParameter("i_Propsal_status_Multi", OracleType.VarChar, 20)
            objOsParam(7) = New OracleParameter("o_Txt_ErrM", OracleType.VarChar, 100)

            objOsParam(0).Direction = ParameterDirection.Input
            objOsParam(0).Value = ReferenceNo
            objOsParam(1).Direction = ParameterDirection.Input
            objOsParam(1).Value = Old_ReferenceNo
            objOsParam(2).Direction = ParameterDirection.Input
            objOsParam(2).Value = Status
            objOsParam(3).Direction = ParameterDirection.Input
            objOsParam(3).Value = Old_Status
            objOsParam(4).Direction = ParameterDirection.Input
            ' Modifydate is first reformatted by the date helper with the pattern "dd/mm/yyyy",
            ' and CDate then parses that result using the current culture. A string that cannot be
            ' parsed throws and is caught below, giving -1.
            objOsParam(4).Value = CDate(objDate.FormatString(Modifydate, "dd/mm/yyyy"))
            objOsParam(5).Direction = ParameterDirection.Input
            objOsParam(5).Value = UserId
            objOsParam(6).Direction = ParameterDirection.Input
            ' When the caller omits PropStatus, "A" is sent.
            objOsParam(6).Value = PropStatus
            objOsParam(7).Direction = ParameterDirection.Output
            ' objObject is typed Object, so getProcArrayList is resolved at run time. If the
            ' object has no such method, an exception is raised and the Catch turns it into -1.
            objArrayList = objObject.getProcArrayList("Quote_Update_Log", objOsParam)
            ' Only element 0 of the returned list is used as the procedure's message, and DBNull
            ' becomes "". If element 0 is Nothing rather than DBNull, E_MSG becomes Nothing and
            ' the Length check below throws, which also ends in -1.
            E_MSG = IIf(IsDBNull(objArrayList(0)), "", objArrayList(0))

            ' Both an empty message and the literal "NA" count as success. For example, "NA" gives
            ' 0, while any other text such as "Invalid status" gives -1.
            If E_MSG.Length = 0 Or E_MSG = "NA" Then
                Return 0
            Else
                Return -1
            End If
        Catch e As Exception
            ' The .NET exception text goes into the same ByRef E_MSG that normally carries the
            ' procedure's message, so callers read one field either way.
            E_MSG = e.Message
            Return -1
        Finally
        End Try


    End Function

    '------------------------------------------------------------------------------------

    '-------------------------------------------------------------------------
    '   Name        : SaveQTLog
    '   Created On  : 23.04.2008
    '   Description : this function is used to update the status as well as to 
    '                 save the pervious status
    '   Parameters  : All are INPUT PARAMETERS
    '                 ReferenceNo   : QUOTATION ID 
    '                 Old_ReferenceNo : PREVIOUS QUOTATION ID 
    '                 Status : (NEW1, APPROVAL4, RATE5, APPROVE2)   (IN CASE QUOTE 1ST TIME BEEn CREATED)
    '                 UserId : Login user id 
    '   Returns     : 0 for Success and -1 for Failure
    '-------------------------------------------------------------------------

    Public Function SaveQTLog(ByVal ReferenceNo As String, ByVal Old_ReferenceNo As String, ByVal UserId As String, ByVal Status As String, ByVal Old_Status As String, ByVal Modifydate As String, Optional ByRef objObject As Object = Nothing, Optional ByRef E_MSG As String = "", Optional ByVal PropStatus As String = "A") As Integer
        ' The date helper is built outside the Try, as in UpdateQTLog. The eight parameters below
        ' are identical to UpdateQTLog's, so changing the parameter list in one method leaves the
        ' two out of step unless both are edited.
        Dim objDate As New Datedll.DateClass
        Dim strSQLstring As String
        Dim objOsParam(7) As OracleParameter
        Dim objArrayList As ArrayList
        Try
            If IsNothing(objObject) Then
                Exit Function
            End If

            objOsParam(0) = New OracleParameter("i_Txt_Quotation_id", OracleType.VarChar, 20)
            objOsParam(1) = New OracleParameter("i_Txt_Parent_Quotation_id", OracleType.VarChar, 20)
            objOsParam(2) = New OracleParameter("i_Txt_Status", OracleType.VarChar, 20)
            objOsParam(3) = New OracleParameter("i_Txt_Old_Status", OracleType.VarChar, 20)
            objOsParam(4) = New OracleParameter("i_Dt_Log_Date", OracleType.DateTime)
            objOsParam(5) = New OracleParameter("i_Txt_User_id", OracleType.VarChar, 100)
            objOsParam(6) = New OracleParameter("i_Propsal_status_Multi", OracleType.VarChar, 20)
            objOsParam(7) = New OracleParameter("o_Txt_ErrM", OracleType.VarChar, 100)

            objOsParam(0).Direction = ParameterDirection.Input
            objOsParam(0).Value = ReferenceNo
            objOsParam(1).Direction = ParameterDirection.Input
            objOsParam(1).Value = Old_ReferenceNo
            objOsParam(2).Direction = ParameterDirection.Input
            objOsParam(2).Value = Status
            objOsParam(3).Direction = ParameterDirection.Input
            objOsParam(3).Value = Old_Status
            objOsParam(4).Direction = ParameterDirection.Input
            ' This follows the same path as UpdateQTLog: the helper reformats the date, a
            ' culture-dependent CDate parses it, and a parse failure lands in the Catch.
            objOsParam(4).Value = CDate(objDate.FormatString(Modifydate, "dd/mm/yyyy"))
            objOsParam(5).Direction = ParameterDirection.Input
            objOsParam(5).Value = UserId
            objOsParam(6).Direction = ParameterDirection.Input
            objOsParam(6).Value = PropStatus
            objOsParam(7).Direction = ParameterDirection.Output

            ' "Quote_Insert_Log" is the only difference from UpdateQTLog's call, which uses
            ' "Quote_Update_Log".
            objArrayList = objObject.getProcArrayList("Quote_Insert_Log", objOsParam)
            E_MSG = IIf(IsDBNull(objArrayList(0)), "", objArrayList(0))

            ' The success rule matches the other methods: an empty, DBNull or "NA" message gives
            ' 0, and any other text gives -1.
            If E_MSG.Length = 0 Or E_MSG = "NA" Then
                Return 0
            Else
                Return -1
            End If
        Catch e As Exception
            E_MSG = e.Message
            Return -1
        Finally
        End Try

    End Function

    '-------------------------------------------------------------------------
    '   Name        : EnableQTLog
    '   Created On  : 23.04.2008
    '   Description : When the quote has not multiple ref. then this function will be re-initated
    '   Parameters  : All are INPUT PARAMETERS
    '                 ReferenceNo   : QUOTATION ID 
    '   Returns     : 0 for Success and -1 for Failure
    '-------------------------------------------------------------------------

    Public Function EnableQTLog(ByVal ReferenceNo As String, Optional ByRef objObject As Object = Nothing, Optional ByRef E_MSG As String = "") As Integer
        Dim objDate As New Datedll.DateClass
        Dim strSQLstring As String
        ' Two slots are used: the quotation id at index 0 and the output message at index 1.
        Dim objOsParam(1) As OracleParameter
        Dim objArrayList As ArrayList

        Try
            ' As in the other methods, a missing objObject returns 0 with no procedure call.
            If IsNothing(objObject) Then
                Exit Function
            End If

            objOsParam(0) = New OracleParameter("i_Txt_Quotation_id", OracleType.VarChar, 20)
            objOsParam(1) = New OracleParameter("o_Txt_ErrM", OracleType.VarChar, 100)

            objOsParam(0).Direction = ParameterDirection.Input
            objOsParam(0).Value = ReferenceNo
            objOsParam(1).Direction = ParameterDirection.Output

            ' Only the quotation id is sent to "Multi_Prop_Quote_Log", so what it changes is
            ' decided entirely inside the procedure.
            objArrayList = objObject.getProcArrayList("Multi_Prop_Quote_Log", objOsParam)
            ' The VB alias form of IIf behaves the same as the unqualified IIf used elsewhere,
            ' with DBNull mapped to "".
            E_MSG = VB.IIf(IsDBNull(objArrayList(0)), "", objArrayList(0))

            ' An empty or "NA" message gives 0, and any other text gives -1.
            If E_MSG.Length = 0 Or E_MSG = "NA" Then
                Return 0
            Else
                Return -1
            End If
        Catch e As Exception
            E_MSG = e.Message
            Return -1
        Finally
        End Try

    End Function
    '---------------------------------------------------------------------------
    '   Created On  : 01-Aug-2008
    '   Description : this function will be used for assign quote from one user to another user
    '   Parameters  : All are INPUT PARAMETERS
    '                 ReferenceNo: QUOTATION ID 
    '                 UserId     : USER ID 
    '   Returns     : 0 for Success and -1 for Failure
    '---------------------------------------------------------------------------
    Public Function Set_AssignQuoteUserStatus(ByVal ReferenceNo As String, ByVal UserId As String, Optional ByRef objObject As Object = Nothing, Optional ByRef E_MSG As String = "") As Integer
        Dim objDate As New Datedll.DateClass
        Dim strSQLstring As String
        ' Three slots are used: the quotation id at 0, the user id of up to 100 characters at 1,
        ' and the output message last at 2.
        Dim objOsParam(2) As OracleParameter
        Dim objArrayList As ArrayList

        Try
            ' A missing objObject returns 0 here too, with E_MSG untouched.
            If IsNothing(objObject) Then
                Exit Function
            End If

            objOsParam(0) = New OracleParameter("i_Txt_Quotation_id", OracleType.VarChar, 20)
            objOsParam(1) = New OracleParameter("i_Txt_User_id", OracleType.VarChar, 100)
            objOsParam(2) = New OracleParameter("o_Txt_ErrM", OracleType.VarChar, 100)

            objOsParam(0).Direction = ParameterDirection.Input
            objOsParam(0).Value = ReferenceNo
            objOsParam(1).Direction = ParameterDirection.Input
            objOsParam(1).Value = UserId
            objOsParam(2).Direction = ParameterDirection.Output

            ' The stored procedure has the same name as this method, and the user id passed in is
            ' the one the quote is assigned to.
            objArrayList = objObject.getProcArrayList("Set_AssignQuoteUserStatus", objOsParam)
            E_MSG = IIf(IsDBNull(objArrayList(0)), "", objArrayList(0))

            ' Outcomes map the same way as in the other three methods.
            If E_MSG.Length = 0 Or E_MSG = "NA" Then
                Return 0
            Else
                Return -1
            End If
        Catch e As Exception
            ' Any failure, including a late-binding or parameter error, is reported as -1 with the
            ' exception text.
            E_MSG = e.Message
            Return -1
        Finally
        End Try

    End Function

    '----------------------------------------------------------------------------------

End Class
