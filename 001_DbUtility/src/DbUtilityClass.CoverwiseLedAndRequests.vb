' Wraps two Oracle stored procedures, each in two forms, over late-bound Object arguments made
' possible by Option Strict Off. The "Temp" forms add parameters to the caller's database object,
' run an anonymous PL/SQL block, read outputs by parameter name, and then empty that object's
' parameter collection so it can be reused. The other forms build a local OracleParameter array,
' pass it to getProcArrayList on the caller's object, and read outputs by position from the
' returned ArrayList. All four return 1 for success and 0 for failure, and report text through the
' ByRef O_Msg. Each date string goes through DateClass.FormatString and is then parsed with the
' pattern dd/MM/yyyy.
Option Strict Off
Option Explicit On
Imports System.Data.OleDb
Imports translatorLib.translator
Imports System.Web

Imports System.Data.OracleClient


Imports LoggingUtility

Partial Public Class dbutil


    ''' <summary>
    ''' Returns 1 when the procedure's o_ret_val is zero or positive, and 0 when it is negative or
    ''' the call throws. If no database object is passed, the first Parameters access fails, the
    ''' Catch sets ret_val to -1, and the result is 0.
    ''' </summary>
    Public Function InsertCoverwiseLEDTemp(ByVal Ref_No As Double, ByVal Ref_Date As String, ByRef O_Msg As String, Optional ByRef objCVOraDatabase As Object = Nothing) As Integer
        Dim dtcls As New Datedll.DateClass
        Dim Sql As String
        Dim ret_val As Double

        Try
            objCVOraDatabase.Parameters.Add("i_ref_no", Ref_No, 1, 2)
            ' ParseExact uses the current culture. If FormatString does not produce the dd/MM/yyyy
            ' shape, ParseExact throws and control goes to the Catch.
            objCVOraDatabase.Parameters.Add("i_ref_date", Date.ParseExact(dtcls.FormatString(Ref_Date, "dd/MM/yyyy"), "dd/MM/yyyy", Nothing), 1, 12)

            objCVOraDatabase.Parameters.Add("o_ret_val", ret_val, 2, 2)
            objCVOraDatabase.Parameters.Add("o_msg", O_Msg, 2, 1)

            ' The placeholders must match the names given to Parameters.Add, because the outputs
            ' are read back by those names.
            Sql = "Begin PROC_UPDATE_COVERWISE_LED(:i_ref_no,:i_ref_date,:o_ret_val,:o_msg); End;"
            objCVOraDatabase.ExecuteSQL(Sql)
            ret_val = objCVOraDatabase.Parameters("o_ret_val").Value
            O_Msg = IIf(IsDBNull(objCVOraDatabase.Parameters("o_msg").Value), "", objCVOraDatabase.Parameters("o_msg").Value)

        Catch ex As Exception
            InsertCoverwiseLEDTemp = 0
            O_Msg = ex.Message
            ret_val = -1
        Finally
            ' Parameters are removed from the highest index down, so each Remove(k) hits an index
            ' that still exists. With a Count of 4, the loop removes 3, 2, 1 and 0. k stays 0 when
            ' no object was passed.
            Dim k As Integer
            If objCVOraDatabase IsNot Nothing Then k = objCVOraDatabase.Parameters.Count
            Do While k
                k = k - 1
                objCVOraDatabase.Parameters.Remove(k)
            Loop
            ' This assignment is what the caller sees, and it overrides the one in the Catch. The
            ' Catch's -1 lands in this branch.
            If ret_val < 0 Then
                InsertCoverwiseLEDTemp = 0
            Else
                InsertCoverwiseLEDTemp = 1
            End If
        End Try
    End Function

    ''' <summary>
    ''' Calls the same procedure through getProcArrayList. Nothing needs clearing afterwards,
    ''' because the parameters live in a local array.
    ''' </summary>
    Public Function InsertCoverwiseLED(ByVal Ref_No As Double, ByVal Ref_Date As String, ByRef O_Msg As String, Optional ByRef objObject As Object = Nothing) As Integer
        Dim dtcls As New Datedll.DateClass
        Dim Arr_List As ArrayList
        ' Four slots, indices 0 to 3, in the procedure's argument order, with the two outputs
        ' last.
        Dim params(3) As OracleClient.OracleParameter
        Dim ret_val As Double
        Try
            params(0) = New OracleClient.OracleParameter("i_ref_no", OracleClient.OracleType.Number)
            params(1) = New OracleClient.OracleParameter("i_ref_date", OracleClient.OracleType.DateTime)
            params(2) = New OracleClient.OracleParameter("o_retval", OracleClient.OracleType.Number)
            params(3) = New OracleClient.OracleParameter("o_msg", OracleClient.OracleType.VarChar, 50)
            params(0).Direction = ParameterDirection.Input
            params(0).Value = Ref_No
            params(1).Direction = ParameterDirection.Input
            params(1).Value = Date.ParseExact(dtcls.FormatString(Ref_Date, "dd/MM/yyyy"), "dd/MM/yyyy", Nothing)
            params(2).Direction = ParameterDirection.Output
            params(3).Direction = ParameterDirection.Output

            Arr_List = objObject.getProcArrayList("PROC_UPDATE_COVERWISE_LED", params)
            ' The return value is read from index 0 of the result list (getProcArrayList reports 0
            ' as "NA") and the message from index 1.
            ret_val = IIf(Arr_List(0) = "NA", 0, Arr_List(0))
            O_Msg = IIf(IsDBNull(Arr_List(1)), "", Arr_List(1))
        Catch ex As Exception
            InsertCoverwiseLED = 0
            O_Msg = ex.Message
            ret_val = -1
        Finally
            ' For example, a returned -2 gives 0, while a returned 0 or "NA" gives 1.
            If ret_val < 0 Then
                InsertCoverwiseLED = 0
            Else
                InsertCoverwiseLED = 1
            End If
        End Try
    End Function

    ''' <summary>
    ''' Unlike the LED functions, success is judged only from the message. The result is 1 when
    ''' O_Msg ends up empty, and 0 otherwise, including when an exception's message has been copied
    ''' into it.
    ''' </summary>
    Public Function GenerateRequestTemp(ByVal TransNo As String, ByVal TransDate As String, ByVal OfficeCode As String, ByVal UserID As String, ByVal GrpID As String, ByVal ProdName As String, ByVal Remarks As String, ByRef O_Msg As String, ByRef objCVOraDatabase As Object) As Integer

        Dim dtcls As New Datedll.DateClass
        Dim Sql As String
        Try
            objCVOraDatabase.Parameters.Add("i_ref_no", TransNo, 1, 2)
            objCVOraDatabase.Parameters.Add("i_ref_date", Date.ParseExact(dtcls.FormatString(TransDate, "dd/MM/yyyy"), "dd/MM/yyyy", Nothing), 1, 12)
            objCVOraDatabase.Parameters.Add("i_office_code", OfficeCode, 1, 2)
            objCVOraDatabase.Parameters.Add("i_user_id", UserID, 1, 1)
            objCVOraDatabase.Parameters.Add("i_grp_id", GrpID, 1, 1)
            objCVOraDatabase.Parameters.Add("i_prod_name", ProdName, 1, 1)
            objCVOraDatabase.Parameters.Add("i_remarks", Remarks, 1, 1)


            ' The incoming O_Msg is bound as the output's initial value. After the call it is
            ' replaced by the procedure's output, or by "" when that output is null.
            objCVOraDatabase.Parameters.Add("o_msg", O_Msg, 2, 1)

            Sql = "Begin cnfgtr_crt_custom_request(:i_ref_no,:i_ref_date,:i_office_code,:i_user_id,:i_grp_id,:i_prod_name,:i_remarks,:o_msg); End;"
            objCVOraDatabase.ExecuteSQL(Sql)
            O_Msg = IIf(IsDBNull(objCVOraDatabase.Parameters("o_msg").Value), "", objCVOraDatabase.Parameters("o_msg").Value)
        Catch ex As Exception
            GenerateRequestTemp = 0
            O_Msg = ex.Message
        Finally
            Dim k As Integer
            ' Clears every parameter in reverse order, as in InsertCoverwiseLEDTemp, leaving the
            ' shared object's collection empty for its next use.
            k = objCVOraDatabase.Parameters.Count
            Do While k
                k = k - 1
                objCVOraDatabase.Parameters.Remove(k)
            Loop
            ' For example, a null o_msg becomes "" and gives 1, while any returned text gives 0.
            If O_Msg = "" Then
                GenerateRequestTemp = 1
            Else
                GenerateRequestTemp = 0
            End If
        End Try

    End Function

    ''' <summary>
    ''' This is the list-based form of GenerateRequestTemp. The params array has eight slots,
    ''' indices 0 to 7, with o_msg last as the only output.
    ''' </summary>
    Public Function GenerateRequest(ByVal TransNo As String, ByVal TransDate As String, ByVal OfficeCode As String, ByVal UserID As String, ByVal GrpID As String, ByVal ProdName As String, ByVal Remarks As String, ByRef O_Msg As String, ByRef objObject As Object) As Integer

        Dim dtcls As New Datedll.DateClass
        Dim Arr_List As ArrayList
        Dim params(7) As OracleClient.OracleParameter
        Try
            params(0) = New OracleClient.OracleParameter("i_ref_no", OracleClient.OracleType.Number)
            params(1) = New OracleClient.OracleParameter("i_ref_date", OracleClient.OracleType.DateTime)
            params(2) = New OracleClient.OracleParameter("i_office_code", OracleClient.OracleType.Number)
            params(3) = New OracleClient.OracleParameter("i_user_id", OracleClient.OracleType.VarChar, 50)
            params(4) = New OracleClient.OracleParameter("i_grp_id", OracleClient.OracleType.VarChar, 50)
            params(5) = New OracleClient.OracleParameter("i_prod_name", OracleClient.OracleType.VarChar, 50)
            params(6) = New OracleClient.OracleParameter("i_remarks", OracleClient.OracleType.VarChar, 50)
            params(7) = New OracleClient.OracleParameter("o_msg", OracleClient.OracleType.VarChar, 50)
            params(0).Direction = ParameterDirection.Input
            params(0).Value = TransNo
            params(1).Direction = ParameterDirection.Input
            params(1).Value = Date.ParseExact(dtcls.FormatString(TransDate, "dd/MM/yyyy"), "dd/MM/yyyy", Nothing)
            params(2).Direction = ParameterDirection.Input
            params(2).Value = OfficeCode
            params(3).Direction = ParameterDirection.Input
            params(3).Value = UserID
            params(4).Direction = ParameterDirection.Input
            params(4).Value = GrpID
            params(5).Direction = ParameterDirection.Input
            params(5).Value = ProdName
            params(6).Direction = ParameterDirection.Input
            params(6).Value = Remarks
            params(7).Direction = ParameterDirection.Output

            ' o_msg is the only output, so it comes back as the first entry of the list.
            Arr_List = objObject.getProcArrayList("cnfgtr_crt_custom_request", params)
            ' The message is read from index 0 of the result list, and null ("NA" from
            ' getProcArrayList) becomes an empty string.
            O_Msg = IIf(IsDBNull(Arr_List(0)) OrElse Arr_List(0) = "NA", "", Arr_List(0))
        Catch ex As Exception
            GenerateRequest = 0
            O_Msg = ex.Message
        Finally
            ' Because the result depends on O_Msg alone, a procedure that reports nothing counts
            ' as success.
            If O_Msg = "" Then
                GenerateRequest = 1
            Else
                GenerateRequest = 0
            End If
        End Try

    End Function

End Class
