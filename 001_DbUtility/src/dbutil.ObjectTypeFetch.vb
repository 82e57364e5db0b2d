' Runs a caller-named stored function through a late-bound database object, binding an
' object-typed output, an object-typed input and an error-message output. It returns the
' function's numeric result and passes the output value and message back through ByRef arguments.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System
Imports System.Web
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports ADODB
Imports System.Math
Imports System.Text.RegularExpressions

Partial Public Class dbutil
#Region "FetchViewDetails"
    ''' <summary>
    ''' Returns 0 when objCVOraDatabase is Nothing or when an exception occurs before the result is
    ''' read, since FetchType is never assigned on those paths.
    ''' </summary>
    Public Function FetchType(ByVal ReferenceType As Object, ByVal ProcedureName As String, ByVal DbTypeName As String, ByRef DbType As Object, Optional ByRef objCVOraDatabase As Object = Nothing, Optional ByRef E_MSG As String = "") As Integer

        Dim strsql As String
        Try
            If IsNothing(objCVOraDatabase) = False Then
                objCVOraDatabase.Parameters.Add("TYPEVAL_OUT", DbType, 2, 108, "INS." & DbTypeName)
                objCVOraDatabase.Parameters.Add("REFERENCE_IN", ReferenceType, 1, 108, "INS.REFERENCE_TYP")
                objCVOraDatabase.Parameters.Add("E_MSG", E_MSG, 2, 1)
                objCVOraDatabase.Parameters.Add("result", 0, 2)
                objCVOraDatabase.Parameters("result").serverType = 2
                ' The name is spliced into the SQL text, so it must be a dotted identifier with an
                ' optional @ suffix, e.g. PKG.GET_TYPE@REMOTE; Nothing becomes "" and fails.
                If Not Regex.IsMatch(If(ProcedureName, ""), "^[A-Za-z_][A-Za-z0-9_$#]*(\.[A-Za-z_][A-Za-z0-9_$#]*)*(@[A-Za-z0-9_$#.]+)?$") Then
                    Throw New ArgumentException("Invalid procedure name.")
                End If
                strsql = "declare result Number; Begin :result := " & ProcedureName & "(:TYPEVAL_OUT,:REFERENCE_IN, :E_MSG); end;"
                objCVOraDatabase.ExecuteSQL(strsql)
                E_MSG = IIf(IsDBNull(objCVOraDatabase.Parameters("E_MSG").Value), "", objCVOraDatabase.Parameters("E_MSG").Value)
                DbType = objCVOraDatabase.Parameters("TYPEVAL_OUT").Value
                FetchType = objCVOraDatabase.Parameters("result").Value
                objCVOraDatabase.Parameters.Remove("result")
                objCVOraDatabase.Parameters.Remove("TYPEVAL_OUT")
                objCVOraDatabase.Parameters.Remove("REFERENCE_IN")
                objCVOraDatabase.Parameters.Remove("E_MSG")


            End If
        Catch ex As Exception
            E_MSG = ex.Message

        Finally

            If IsNothing(objCVOraDatabase) = False Then
                ' Removes every parameter, including any the caller added earlier, even after a
                ' failure.
                While objCVOraDatabase.Parameters.Count > 0
                    objCVOraDatabase.Parameters.Remove(0)

                End While
            End If

        End Try

    End Function
#End Region

End Class
