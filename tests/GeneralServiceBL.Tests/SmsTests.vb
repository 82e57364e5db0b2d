Imports Xunit

''' <summary>
''' Classes in the MailSms collection run one after another and share the MailSmsStandIns instance
''' that the constructor receives.
''' </summary>
<Collection("MailSms")>
Public Class SmsTests
    Private ReadOnly standIns As MailSmsStandIns

    Public Sub New(ByVal fixture As MailSmsStandIns)
        standIns = fixture
    End Sub

    <Fact>
    Public Sub SmsReachesGatewayForBothNumbers()
        Dim service As New GeneralService()
        ' The random mark makes the message text unique, so Sms(mark) and StatusRows(mark) find
        ' only this test's traffic. Result blocks until SendSMS finishes.
        Dim mark As String = Guid.NewGuid().ToString("N")
        Assert.Equal("Message sent successfully.", service.SendSMS("9800000001", "Premium due " & mark).Result)
        Assert.Equal("Message sent successfully.", service.SendSMS("9800000002", "Premium due " & mark).Result)
        Dim sent As List(Of String()) = standIns.Sms(mark)
        ' Each sent entry holds the number at index 1 and the text at index 2. The numbers are
        ' sorted because the two messages may arrive in either order.
        Assert.Equal({"9800000001", "9800000002"}, sent.Select(Function(l) l(1)).OrderBy(Function(n) n).ToArray())
        Assert.All(sent, Sub(l) Assert.Equal("Premium due " & mark, l(2)))
        Assert.Equal(2, standIns.StatusRows(mark).Select("is_success = 'S'").Length)
    End Sub

    <Fact>
    Public Sub WrongGatewayPasswordGivesFailureRow()
        Dim param As New GeneralServiceParam() With {.SystemSMSServer = "127.0.0.1:58090", .SystemSMSUserID = "backend", .SystemSMSUserPWD = "wrong"}
        Dim mark As String = Guid.NewGuid().ToString("N")
        ' With the wrong gateway password the result starts with ERROR: and contains 401. Nothing
        ' is delivered, and one status row marked F keeps the same text.
        Dim result As String = New GeneralService(param).SendSMS("9800000003", "Refused " & mark).Result
        Assert.StartsWith("ERROR:", result)
        Assert.Contains("401", result)
        Assert.Empty(standIns.Sms(mark))
        Dim rows As DataTable = standIns.StatusRows(mark)
        Assert.Equal(1, rows.Rows.Count)
        Assert.Equal("F", rows.Rows(0)("is_success"))
        Assert.Equal(result, rows.Rows(0)("txt_error_desc"))
    End Sub
End Class
