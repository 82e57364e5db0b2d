' Approval escalation in a request. escalate.ashx calls GeneralService.EscalateApprovalDefinition
' (the WF3 runtime and con from Application) and prints the escalation records the call wrote
' (request, its group, the group it escalated to, the escalation day).
Imports System.Web

Public Class EscalatePage
    Implements IHttpHandler

    Public ReadOnly Property IsReusable() As Boolean Implements IHttpHandler.IsReusable
        Get
            Return False
        End Get
    End Property

    Public Sub ProcessRequest(ByVal context As HttpContext) Implements IHttpHandler.ProcessRequest
        Dim before As List(Of String) = Records()
        Dim objService As New GeneralServiceBL.GeneralService()
        objService.EscalateApprovalDefinition()
        Dim written As List(Of String) = Records()
        For Each record As String In before
            written.Remove(record)
        Next
        context.Response.ContentType = "text/plain"
        context.Response.Write("escalated: " & written.Count & vbLf)
        For Each record As String In written
            context.Response.Write(record & vbLf)
        Next
    End Sub

    Private Shared Function Records() As List(Of String)
        Dim dt As System.Data.DataTable = New DbUtility.DataObjectClass().getSQLDataTable("SELECT requestid, txt_child_group, txt_escalate_group, dat_escalate_date FROM ins.workflow_escalation_dtls ORDER BY requestid, txt_escalate_group")
        Return dt.Rows.Cast(Of System.Data.DataRow)().Select(Function(r) String.Join(" ", r.ItemArray)).ToList()
    End Function
End Class
