Imports System.Net
Imports Xunit

' clsConfExHandlingBL inside a page of the example host: the message table kept in the
' application's Cache, the Session values, and the message-box URL of cfDisplayServerSideMessage.
<Collection("example host")>
Public Class MessagePageTests
    <Fact>
    Public Sub ShowsTheProductMessageFromTheCachedTableAndLogsTheSessionValues()
        Dim cookies As New CookieContainer()
        Dim query As String = "message.aspx?msgid=9601&prod=11&values=100,200&error=E5"
        Dim page As String = ExampleHost.GetPage(query & "&URL=../Policy/NewPolicy.aspx&ModeOfOperation=NEWPOLICY&AppUserID=webuser1", cookies)
        Assert.Equal("//Common/frmMessageBox.aspx?ErrorID=11-frmPolicy-E5&ConfExHndl=Y&ErrMsgID=&Alert=Y&SeverityLevel=2&ConfHybridMsg=Y" & vbLf &
                     vbNewLine & "Limit:, Amount 100 over 200" & vbLf, page)
        Assert.Equal("New Policy|webuser1|Policy/NewPolicy.aspx", ExampleHost.Sql(
            "SELECT txt_transaction_type || '|' || txt_reject_user_id || '|' || txt_navigation_path FROM ins.cnfgtr_man_sys_reject_dtls WHERE txt_reject_user_id = 'webuser1'"))

        ' The table was read once: a changed row shows only after the cache drops it.
        ExampleHost.Sql("UPDATE ins.gen_message_structure SET txt_message = 'Changed' WHERE num_message_id = 9601")
        Assert.Contains("Limit:, Amount 100 over 200", ExampleHost.GetPage(query, cookies))
        ' A query without URL keeps the session's.
        Assert.Equal("Policy/NewPolicy.aspx", ExampleHost.Sql("SELECT string_agg(DISTINCT txt_navigation_path, ',') FROM ins.cnfgtr_man_sys_reject_dtls WHERE txt_reject_user_id = 'webuser1'"))
    End Sub
End Class
