Imports Xunit

<Collection("MailSms")>
Public Class MailTests
    Private ReadOnly standIns As MailSmsStandIns

    Public Sub New(ByVal fixture As MailSmsStandIns)
        standIns = fixture
    End Sub

    <Fact>
    Public Sub MailReachesBothRecipientsWithAttachments()
        Dim service As New GeneralService()
        ' A fresh GUID marker in every subject and body keeps these mails apart from those of
        ' other tests and runs in the same folder.
        Dim mark As String = Guid.NewGuid().ToString("N")
        Assert.Equal("Mail sent successfully.", service.SendMailFunc("one@client.test,two@client.test", "backend@insurer.test", "Plain " & mark, "Body " & mark, "<p>Quote " & mark & "</p>"))
        Assert.Equal("Mail sent successfully.", service.SendNotificationMailFunc("one@client.test,two@client.test", "backend@insurer.test", "Notice " & mark, "<b>Notice</b>", {"<p>Note " & mark & "</p>"}, {"Note" & mark & ".htm"}))
        Assert.Equal("Mail sent successfully.", service.SendMailFuncWithAttachment("one@client.test,two@client.test", "backend@insurer.test", "Schedule " & mark, "Schedule body", {"<p>Row " & mark & "</p>"}, {"Schedule"}))

        For Each subject As String In {"Plain ", "Notice ", "Schedule "}
            Dim mails As List(Of String) = standIns.Mails("Subject: " & subject & mark)
            Assert.Equal(2, mails.Count)
            Assert.Contains(mails, Function(m) m.Contains("X-RcptTo: one@client.test"))
            Assert.Contains(mails, Function(m) m.Contains("X-RcptTo: two@client.test"))
        Next
        ' Each mail carries its attachment (base64 of the written text), the last also the two images.
        Dim quote As String = Convert.ToBase64String(Text.Encoding.ASCII.GetBytes("<p>Quote " & mark & "</p>"))
        Assert.All(standIns.Mails("Subject: Plain " & mark), Sub(m) Assert.Contains(quote, m))
        Assert.All(standIns.Mails("Subject: Schedule " & mark), Sub(m) Assert.Contains("INS_Co_Img.gif", m))
        Assert.All(standIns.Mails("Subject: Schedule " & mark), Sub(m) Assert.Contains("Signature.JPG", m))

        ' Status rows are matched on the marker in either subject or body. These three sends leave
        ' four success rows and no failure row.
        Dim rows As DataTable = standIns.StatusRows(mark)
        Assert.Equal(4, rows.Select("is_success = 'S'").Length)
        Assert.Equal(0, rows.Select("is_success = 'F'").Length)
    End Sub

    <Fact>
    Public Sub RefusedMailGivesFailureRow()
        Dim param As New GeneralServiceParam() With {.SystemMailServer = "127.0.0.1", .EmailPort = "2599", .EmailAuthPassword = "x"}
        Dim mark As String = Guid.NewGuid().ToString("N")
        Dim result As String = New GeneralService(param).SendMailFunc("one@client.test", "backend@insurer.test", "Down " & mark, "Body", "")
        Assert.StartsWith("ERROR:", result)
        Dim rows As DataTable = standIns.StatusRows(mark)
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal("F", rows.Rows(0)("is_success"))
        Assert.Equal(result, rows.Rows(0)("txt_error_desc"))
    End Sub
End Class
