Imports Xunit

<Collection("MailSms")>
Public Class ScheduledMessageTests
    Private ReadOnly standIns As MailSmsStandIns

    Public Sub New(ByVal fixture As MailSmsStandIns)
        standIns = fixture
    End Sub

    <Fact>
    Public Sub BirthdayAndCustomMessagesReachTheirCustomers()
        Dim service As New GeneralService()
        ' Counts the birthday mails already in the folder, which keeps mails from earlier runs, so
        ' exactly one new mail can be required.
        Dim before As Integer = standIns.Mails("Many happy returns MS10").Count
        Assert.Equal("Mail sent successfully.", service.SendServiceBirthDayMail())
        Assert.Equal("Message sent successfully.", service.SendServiceBirthDaySMS())
        Dim birthday As List(Of String) = standIns.Mails("Many happy returns MS10")
        Assert.Equal(before + 1, birthday.Count)
        Assert.Contains(birthday, Function(m) m.Contains("X-RcptTo: born.today@client.test"))
        ' Each SMS record line splits on tabs into time, number and text, so index 1 is the
        ' number.
        Assert.Contains(standIns.Sms("Many happy returns MS10"), Function(l) l(1) = "9822200002")

        Dim db As New DbUtility.DataObjectClass()
        Dim lastSent As String = "select dat_message_last_sent_time from email_sms_message where txt_subject = 'Renewal reminder'"
        ' The stored last-sent time is read before sending. After the run it must lie more than 23
        ' hours later.
        Dim yesterday As Date = CDate(db.getSQLDataTable(lastSent).Rows(0)(0))
        Assert.Equal("Mail sent successfully.", service.SendServiceCustomMail())
        ' SendServiceCustomSMS returns a result whose Result holds the text, while the mail
        ' methods return their text directly.
        Assert.Equal("Message sent successfully.", service.SendServiceCustomSMS().Result)
        For Each mail As String In {"custom.one@client.test", "custom.two@client.test"}
            Assert.Contains(standIns.Mails("Subject: Renewal reminder"), Function(m) m.Contains("X-RcptTo: " & mail))
        Next
        ' Distinct is needed because the record file keeps messages from earlier runs, so a number
        ' may appear more than once.
        Assert.Equal({"9822200003", "9822200004"}, standIns.Sms("Renew by SMS MS10").Select(Function(l) l(1)).Distinct().OrderBy(Function(n) n).ToArray())
        ' Each message's last-sent time moves on to the run, so a daily message waits for the next day.
        Assert.True(CDate(db.getSQLDataTable(lastSent).Rows(0)(0)) > yesterday.AddHours(23))
        ' A second custom-mail run right after the first sends nothing and returns an empty
        ' string.
        Assert.Equal("", service.SendServiceCustomMail())
    End Sub

    <Fact>
    Public Sub FailedMessagesAreSentAgain()
        Dim mark As String = Guid.NewGuid().ToString("N")
        Dim db As New DbUtility.DataObjectClass()
        ' Seeds three failed rows under a unique marker: a mail with a body, a mail without a
        ' body, and an SMS.
        db.ExecuteSQL("insert into email_sms_status (is_mail_sms, txt_message_to, txt_message_from, txt_subject, txt_message_body, is_success) values ('M', 'retry@client.test', 'backend@insurer.test', 'Retry " & mark & "', 'First body', 'F')")
        db.ExecuteSQL("insert into email_sms_status (is_mail_sms, txt_message_to, txt_message_from, txt_subject, is_success) values ('M', 'retry2@client.test', 'backend@insurer.test', 'Retry2 " & mark & "', 'F')")
        db.ExecuteSQL("insert into email_sms_status (is_mail_sms, txt_message_to, txt_message_body, is_success) values ('S', '9833300001', 'Retry " & mark & "', 'F')")
        Dim service As New GeneralService()
        ' On this path both retry runs report an empty string rather than a success text.
        Assert.Equal("", service.SendServiceMail())
        Assert.Equal("", service.SendServiceSMS().ErrorText)
        Assert.Single(standIns.Mails("Subject: Retry " & mark))
        ' A mail without a body is sent again without the body of the one before it.
        Assert.DoesNotContain("First body", Assert.Single(standIns.Mails("Subject: Retry2 " & mark)))
        Assert.Single(standIns.Sms("Retry " & mark))
        ' The failed rows are marked sent; each new send wrote its own success row.
        Dim rows As DataTable = standIns.StatusRows(mark)
        ' Six success rows: the three seeded rows now marked S, plus one new success row for each
        ' resend.
        Assert.Equal(6, rows.Select("is_success = 'S'").Length)
        Assert.Equal(0, rows.Select("is_success = 'F'").Length)
    End Sub
End Class
