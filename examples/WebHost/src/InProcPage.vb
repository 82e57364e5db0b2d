' DataObjectClass's OO4O in-proc access in a request (Application("OraSession")).
' inproc.ashx?pkg=..&min=..&user=..&end=commit|rollback prints getObject's type, the rows of
' getCursorDataTable (pkg.RETURNDATA) and of getSQLDataTableForInproc, and the values of
' getArrayListForTypeTable (pkg.ADD_GROUP) run in an in-proc transaction that is committed or
' rolled back.
Imports System.Web
Imports DbUtility

Public Class InProcPage
    Implements IHttpHandler

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            ' False tells ASP.NET to make a new handler instance for each request.
            Return False
        End Get
    End Property

    ''' <summary>
    ''' Builds one in-proc parameter on the given package. The direction and data type codes are
    ''' passed through unchanged, and ObjectName is left empty.
    ''' </summary>
    Private Shared Function Param(ByVal pkg As String, ByVal name As String, ByVal value As Object, ByVal direction As Integer, ByVal type As Integer) As InProcParameter
        Return New InProcParameter With {.PackageName = pkg, .ParameterName = name, .Value = value, .Direction = direction, .DataType = type, .ObjectName = ""}
    End Function

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim pkg As String = context.Request("pkg")
        Dim out As New System.Text.StringBuilder
        Dim objData As New DataObjectClass

        ' getObject is called first, so the type name of INS.REFERENCE_TYP heads the output.
        out.Append(objData.getObject("INS.REFERENCE_TYP").TypeName & vbLf)

        Dim cursorParams As New ArrayList From {Param(pkg, "P_MIN", context.Request("min"), 1, 2), Param(pkg, "P_CUR", DBNull.Value, 2, 102)}
        Dim dtCursor As DataTable = objData.getCursorDataTable(cursorParams, "P_CUR")
        ' If no table comes back, the request ends with only the error message. Nothing already in
        ' out is written, and ContentType is never set.
        If dtCursor Is Nothing Then
            context.Response.Write("getCursorDataTable: " & objData.ErrorMessage & vbLf)
            Return
        End If
        For Each row As DataRow In dtCursor.Rows
            out.Append(String.Join(",", row.ItemArray) & vbLf)
        Next

        ' The plain query runs on this command object, which is closed before the in-proc
        ' transaction begins.
        Dim objCommand As Object = objData.getCommandObject()
        For Each row As DataRow In objData.getSQLDataTableForInproc(objCommand, "SELECT userid, grpid FROM cnfgtr_grp_user WHERE userid LIKE 'web_ado_%' ORDER BY userid").Rows
            out.Append(String.Join(",", row.ItemArray) & vbLf)
        Next
        objCommand.Close()

        ' ADD_GROUP runs inside this transaction. Its effect is kept only when end=commit; any
        ' other value, or none, rolls it back.
        objData.BeginInProcTransaction()
        Dim addParams As New ArrayList From {Param(pkg & ".ADD_GROUP", "P_USER", context.Request("user"), 1, 1), Param(pkg & ".ADD_GROUP", "P_GROUP", "WEBGRP", 1, 1),
                                             Param(pkg & ".ADD_GROUP", "O_MSG", "", 2, 1), Param(pkg & ".ADD_GROUP", "O_COUNT", 0, 2, 2)}
        ' The values handed back for these parameters are joined with commas into one line.
        Dim values As ArrayList = objData.getArrayListForTypeTable(addParams, "O_COUNT")
        out.Append(String.Join(",", values.ToArray()) & vbLf)
        If context.Request("end") = "commit" Then objData.CommitInProcTransaction() Else objData.RollBackInProcTransaction()

        ' The whole buffer is written only here, after the transaction has been ended.
        context.Response.ContentType = "text/plain"
        context.Response.Write(out.ToString())
    End Sub
End Class
