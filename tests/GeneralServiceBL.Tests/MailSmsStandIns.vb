Imports System.IO
Imports Xunit

''' <summary>
''' Starts the database, the SMTP stand-in and the SMS gateway stand-in (scripts/mail-sms-start.sh)
''' for the mail and SMS tests, reads back what they received, and stops the two stand-ins after
''' the last of these tests. The WebHost tests start and stop the same stand-ins in parallel, so
''' each holds the lock .run/mail-sms-use.lock while it uses them.
''' </summary>
Public Class MailSmsStandIns
    Implements IDisposable
    Private ReadOnly objLock As FileStream

    Public Sub New()
        Dim db As New TestDatabase()
        objLock = TestDatabase.HoldLock("mail-sms-use.lock")
        TestDatabase.Run("bash", "scripts/mail-sms-start.sh")
    End Sub

    ''' <summary>The mails the SMTP stand-in received whose text holds marker.</summary>
    Public Function Mails(ByVal marker As String) As List(Of String)
        Dim found As New List(Of String)
        For Each f As String In Directory.GetFiles(Path.Combine(TestDatabase.Root, ".run", "mail", "new"))
            Dim text As String = File.ReadAllText(f)
            If text.Contains(marker) Then found.Add(text)
        Next
        Return found
    End Function

    ''' <summary>The lines (time, number, text) the SMS gateway stand-in recorded whose text holds marker.</summary>
    Public Function Sms(ByVal marker As String) As List(Of String())
        Dim found As New List(Of String())
        Dim record As String = Path.Combine(TestDatabase.Root, ".run", "sms", "messages.txt")
        If File.Exists(record) Then
            For Each line As String In File.ReadAllLines(record)
                If line.Contains(marker) Then found.Add(line.Split(ControlChars.Tab))
            Next
        End If
        Return found
    End Function

    ''' <summary>Status rows (recipient, success flag, error text) written for a subject or body.</summary>
    Public Function StatusRows(ByVal marker As String) As DataTable
        Return New DbUtility.DataObjectClass().getSQLDataTable("select txt_message_to, is_success, txt_error_desc from email_sms_status where txt_subject like '%" & marker & "%' or txt_message_body like '%" & marker & "%' order by txt_message_to")
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            TestDatabase.Run("bash", "scripts/mail-sms-stop.sh")
        Finally
            objLock.Dispose()
        End Try
    End Sub
End Class

<CollectionDefinition("MailSms")>
Public Class MailSmsCollection
    Implements ICollectionFixture(Of MailSmsStandIns)
End Class
