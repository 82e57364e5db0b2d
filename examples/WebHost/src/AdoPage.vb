' dbutil's ADO helpers in a request. ado.ashx opens an ADODB connection with GetOpenConnection,
' reads the user groups with GetOpenRecordset and prints each row's fields through CheckNull.
Imports System.Web

Public Class AdoPage
    Implements IHttpHandler

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim objDbUtil As New DbUtility.dbutil
        Dim conn As ADODB.Connection = objDbUtil.GetOpenConnection("Provider=OraOLEDB.Oracle;" & context.Application("con"))
        Dim rst As ADODB.Recordset = objDbUtil.GetOpenRecordset(conn, "SELECT userid, grpid FROM cnfgtr_grp_user ORDER BY userid")
        context.Response.ContentType = "text/plain"
        While Not rst.EOF
            context.Response.Write(objDbUtil.CheckNull(rst.Fields(0).Value) & "=" & objDbUtil.CheckNull(rst.Fields(1).Value, "(none)") & vbLf)
            rst.MoveNext()
        End While
    End Sub
End Class
