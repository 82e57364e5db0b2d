' clsConfExHandlingBL in a page. message.aspx?msgid=..&prod=..&values=..&error=..
' [&URL=..&ModeOfOperation=..&AppUserID=..] keeps the given Session values (as the product's earlier
' pages do), builds the product message with cfGetFixedMessage, shows it with
' cfDisplayServerSideMessage and prints the message-box URL and the plain message text.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.HtmlControls

Public Class MessagePage
    Inherits Page
    Implements System.Web.SessionState.IRequiresSessionState

    Private strOutput As String

    Protected Overrides Sub OnInit(ByVal e As EventArgs)
        Controls.Add(New HtmlForm With {.ID = "frmPolicy"})
        MyBase.OnInit(e)
    End Sub

    Protected Overrides Sub OnLoad(ByVal e As EventArgs)
        MyBase.OnLoad(e)
        For Each key As String In New String() {"URL", "ModeOfOperation", "AppUserID"}
            If Request.QueryString(key) IsNot Nothing Then Session(key) = Request.QueryString(key)
        Next
        Dim objMsg As New DbUtility.clsConfExHandlingBL()
        Dim strMessage As String = objMsg.cfGetFixedMessage("", Request("msgid"), Request("prod"), "", Request("values"))
        strOutput = objMsg.cfDisplayServerSideMessage(Me, Request("error"), strMessage) & vbLf & objMsg.UnFormattedErrorMessage & vbLf
    End Sub

    Protected Overrides Sub Render(ByVal writer As HtmlTextWriter)
        Response.ContentType = "text/plain"
        writer.Write(strOutput)
    End Sub
End Class
