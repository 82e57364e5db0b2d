' Wraps Oracle stored-procedure calls that assign a number to a reference, force a request forward
' and update a status, reporting results through a ByRef message string. Methods given
' objCVOraDatabase add positional parameters to its shared Parameters collection, run an anonymous
' PL/SQL block through ExecuteSQL and read the output parameters. Their Finally blocks then empty
' that collection so the next call starts clean. GenerateNumbers instead builds an OracleParameter
' array and passes it to getProcArrayList on objObject. The number-generating methods count an
' empty message as success.
Option Strict Off
Option Explicit On 

Imports System
Imports System.Data
Imports System.Data.OracleClient
Imports System.Web
Imports System.Web.HttpContext
Imports VB = Microsoft.VisualBasic
Imports translatorLib.translator
Imports Datedll.DateClass
Imports System.Data.OleDb

Imports System.Data.SqlClient

Partial Public Class dbutil

    Public Function GenerateNumbersTemp(ByVal TransNo As String, ByVal TransDate As String, ByVal Number As String _
    , ByVal NumberID As String, ByRef O_Msg As String, ByRef objCVOraDatabase As Object) As Integer
        Dim dt1 As New Datedll.DateClass
        Dim thisMethod As String
        Dim counter As Integer
        Try
            objCVOraDatabase.Parameters.Add("i_ref_no", TransNo, 1, 2)
            ' TransDate is first rewritten by FormatString and then parsed strictly as dd/MM/yyyy,
            ' so input that does not come out in that format throws, and the Catch puts the
            ' exception text in O_Msg.
            objCVOraDatabase.Parameters.Add("i_ref_date", DateTime.ParseExact(dt1.FormatString(TransDate, "dd/MM/yyyy"), "dd/MM/yyyy", Nothing), 1, 12)
            objCVOraDatabase.Parameters.Add("i_number", Number, 1, 2)        'Number Phan duong
            objCVOraDatabase.Parameters.Add("i_num_id", NumberID, 1, 1)
            objCVOraDatabase.Parameters.Add("o_msg", O_Msg, 2, 1)

            thisMethod = "Begin proc_update_policy_no(:i_ref_no,:i_ref_date,:i_number,:i_num_id,:o_msg); End;"

            objCVOraDatabase.ExecuteSQL(thisMethod)

            ' A null output becomes "", which the Finally block treats as success.
            O_Msg = IIf(IsDBNull(objCVOraDatabase.Parameters("o_msg").Value), "", objCVOraDatabase.Parameters("o_msg").Value)

        Catch ex As Exception
            ' This value does not stand, because Finally recomputes the result from O_Msg, which
            ' now holds the exception text.
            GenerateNumbersTemp = 0
            O_Msg = ex.Message
        Finally
            ' Removal runs from the highest index down, so each index is still valid when it is
            ' removed; parameters left behind would clash with the names added by the next call on
            ' the same object.
            counter = objCVOraDatabase.Parameters.Count
            While counter <> 0
                counter -= 1
                objCVOraDatabase.Parameters.Remove(counter)
            End While
            ' The result depends only on the message: "" gives 1 and anything else gives 0, even
            ' if no exception occurred.
            If O_Msg = "" Then
                GenerateNumbersTemp = 1
            Else
                GenerateNumbersTemp = 0
            End If
        End Try
    End Function

    Public Function GenerateNumbers(ByVal TransNo As String, ByVal TransDate As String, ByVal Number As String _
    , ByVal NumberID As String, ByRef O_Msg As String, ByRef objObject As Object) As Integer
        Dim dt1 As New Datedll.DateClass
        Try
            Dim collReturnValue As ArrayList

            ' Dim param(4) makes five elements, indices 0 to 4, one for each argument of
            ' proc_update_policy_no.
            Dim param(4) As OracleParameter
            param(0) = New OracleParameter("i_ref_no", OracleType.Number)
            param(1) = New OracleParameter("i_ref_date", OracleType.DateTime)
            param(2) = New OracleParameter("i_number", OracleType.Number)
            param(3) = New OracleParameter("i_num_id", OracleType.VarChar, 12)
            param(4) = New OracleParameter("o_msg", OracleType.VarChar, 50)

            param(0).Direction = ParameterDirection.Input
            param(0).Value = TransNo

            param(1).Direction = ParameterDirection.Input
            param(1).Value = DateTime.ParseExact(dt1.FormatString(TransDate, "dd/MM/yyyy"), "dd/MM/yyyy", Nothing)

            param(2).Direction = ParameterDirection.Input
            param(2).Value = Number

            param(3).Direction = ParameterDirection.Input
            param(3).Value = NumberID

            param(4).Direction = ParameterDirection.Output
            collReturnValue = objObject.getProcArrayList("proc_update_policy_no", param)
            ' The first returned value is taken as the message. A null ("NA" from getProcArrayList)
            ' becomes "", which counts as success.
            O_Msg = IIf(IsDBNull(collReturnValue(0)) OrElse collReturnValue(0) = "NA", "", collReturnValue(0))

        Catch ex As Exception
            GenerateNumbers = 0
            O_Msg = ex.Message
        Finally
            If O_Msg = "" Then
                GenerateNumbers = 1
            Else
                GenerateNumbers = 0
            End If

        End Try
    End Function

    ''' <summary>
    ''' Returns nothing, so the caller must read O_Msg; procedure errors and exceptions both arrive
    ''' there.
    ''' </summary>
    Public Sub RequestForceForward(ByVal RequestID As String _
 , ByRef O_Msg As String, ByRef objCVOraDatabase As Object)
        Dim counter As Integer
        Try
            Dim thisMethod As String

            objCVOraDatabase.Parameters.Add("REQID", RequestID, 1, 1)
            objCVOraDatabase.Parameters.Add("ERRORTEXT", O_Msg, 2, 1)

            thisMethod = "Begin CNFGTR_REQUEST_FORCE_FORWARD(:REQID,:ERRORTEXT); End;"

            objCVOraDatabase.ExecuteSQL(thisMethod)

            O_Msg = IIf(IsDBNull(objCVOraDatabase.Parameters("ERRORTEXT").Value), "", objCVOraDatabase.Parameters("ERRORTEXT").Value)

        Catch ex As Exception
            O_Msg = ex.Message
        Finally
            counter = objCVOraDatabase.Parameters.Count
            While counter <> 0
                counter -= 1
                objCVOraDatabase.Parameters.Remove(counter)
            End While
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the other methods, this one returns the function value the PL/SQL block assigns to
    ''' :result, and ErrorText is reported separately; an exception makes it return 0.
    ''' </summary>
    Public Function UpdateStatus(ByVal Reference_typ As Object, ByRef ErrorText As String, ByVal Repeat As Integer, ByVal Status As String, _
                                 ByRef objCVOraDatabase As Object) As Integer
        Dim intReturnValue As Integer
        Dim thisMethod As String
        Dim counter As Integer

        Try
            objCVOraDatabase.Parameters.Add("Repeat", Repeat, 1, 2)
            objCVOraDatabase.Parameters.Add("NEWSTATUS", Status, 1, 1)
            ' Reference_typ is bound as an object parameter with the database type name
            ' INS.REFERENCE_TYP, so its structure must match that type.
            objCVOraDatabase.Parameters.Add("REFERENCE_VAR", Reference_typ, 1, 108, "INS.REFERENCE_TYP")
            objCVOraDatabase.Parameters.Add("e_msg", "", 2, 1)
            objCVOraDatabase.Parameters.Add("result", 0, 2)
            ' The type is set after Add because this Add call was given no type argument.
            objCVOraDatabase.Parameters("result").serverType = 2

            thisMethod = "Begin :result:= CNFGTR_UPDATE_STATUS(:Repeat,:NEWSTATUS,:REFERENCE_VAR,:e_msg); End;"

            objCVOraDatabase.ExecuteSQL(thisMethod)

            intReturnValue = objCVOraDatabase.Parameters("result").Value
            ErrorText = IIf(IsDBNull(objCVOraDatabase.Parameters("e_msg").Value), "", objCVOraDatabase.Parameters("e_msg").Value)
            UpdateStatus = intReturnValue
        Catch ex As Exception
            UpdateStatus = 0
            ErrorText = ex.Message
            intReturnValue = -1
        Finally
            counter = objCVOraDatabase.Parameters.Count
            While counter <> 0
                counter -= 1
                objCVOraDatabase.Parameters.Remove(counter)
            End While
        End Try
    End Function

    ''' <summary>
    ''' Drops the last character by reversing, skipping the first character and reversing back, for
    ''' example "ABC," becomes ",CBA", then "CBA", then "ABC"; an empty string stays empty.
    ''' </summary>
    Private Function TrimLastChar(ByRef InText As String)
        TrimLastChar = StrReverse(Mid(StrReverse(InText), 2))
    End Function

End Class
