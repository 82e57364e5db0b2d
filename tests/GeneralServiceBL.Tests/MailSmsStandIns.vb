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
    Public ReadOnly Root As String
    Private ReadOnly objLock As FileStream

    Public Sub New()
        Dim db As New TestDatabase()
        Root = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(Root, "scripts", "mail-sms-start.sh"))
            Root = Path.GetDirectoryName(Root.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Directory.CreateDirectory(Path.Combine(Root, ".run"))
        objLock = New FileStream(Path.Combine(Root, ".run", "mail-sms-use.lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
        Do
            Try
                objLock.Lock(0, 1)
                Exit Do
            Catch ex As IOException
                Threading.Thread.Sleep(500)
            End Try
        Loop
        Run("mail-sms-start.sh")
    End Sub

    ''' <summary>The mails the SMTP stand-in received whose text holds marker.</summary>
    Public Function Mails(ByVal marker As String) As List(Of String)
        Dim found As New List(Of String)
        For Each f As String In Directory.GetFiles(Path.Combine(Root, ".run", "mail", "new"))
            Dim text As String = File.ReadAllText(f)
            If text.Contains(marker) Then found.Add(text)
        Next
        Return found
    End Function

    ''' <summary>The lines (time, number, text) the SMS gateway stand-in recorded whose text holds marker.</summary>
    Public Function Sms(ByVal marker As String) As List(Of String())
        Dim found As New List(Of String())
        Dim record As String = Path.Combine(Root, ".run", "sms", "messages.txt")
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

    Private Sub Run(ByVal script As String)
        Dim info As New ProcessStartInfo("bash", Path.Combine(Root, "scripts", script)) With {.UseShellExecute = False, .RedirectStandardError = True, .RedirectStandardOutput = True}
        Using p As Process = Process.Start(info)
            p.StandardOutput.ReadToEnd()
            Dim err As String = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New Exception(script & " failed: " & err)
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            Run("mail-sms-stop.sh")
        Finally
            objLock.Dispose()
        End Try
    End Sub
End Class

<CollectionDefinition("MailSms")>
Public Class MailSmsCollection
    Implements ICollectionFixture(Of MailSmsStandIns)
End Class
