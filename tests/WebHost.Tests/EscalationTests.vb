Imports System.IO
Imports System.Threading
Imports Xunit

' GeneralService.EscalateApprovalDefinition in a request of the example host (escalate.ashx):
' the WF3 runtime from Application runs WorkFlowForApprovalMechanism's EscalationWorkflow, which
' gives the parent group (DataAccessClass.getEscalationParentDetail); the parent's users get the mail
' at the SMTP stand-in. Data: examples/WebHost/escalation-requests.sql.
<Collection("example host")>
Public Class EscalationTests
    Implements IClassFixture(Of SmtpStandIn)

    <Fact>
    Public Sub EscalatesThePendingRequestsOnTheirDayUnlessItIsAHoliday()
        ExampleHost.Psql("-f """ & Path.Combine(ExampleHost.Root, "examples", "WebHost", "escalation-requests.sql") & """")
        Dim mailDir As String = Path.Combine(ExampleHost.Root, ".run", "mail", "new")
        Dim before As New HashSet(Of String)(Directory.GetFiles(mailDir))

        ' The escalation day is a holiday of the requests' office: it moves on a day.
        ExampleHost.Sql("INSERT INTO ins.cnfgtr_holiday_mstr (office_code, holiday) VALUES (9610, current_date)")
        Assert.Equal("escalated: 0" & vbLf, ExampleHost.GetPage("escalate.ashx"))

        ExampleHost.Sql("DELETE FROM ins.cnfgtr_holiday_mstr WHERE office_code = 9610")
        Dim today As String = DateTime.Today.ToString("yyyy-MM-dd")
        Assert.Equal("escalated: 2" & vbLf & "961001 ESC_UW ESC_MANAGER " & today & vbLf & "961002 ESC_UW ESC_MANAGER " & today & vbLf,
                     ExampleHost.GetPage("escalate.ashx"))
        Dim requestDay As String = DateTime.Today.AddDays(-2).ToString("yyyy-MM-dd")
        Assert.Equal("961001|96100101|" & requestDay & ",961002|96100102|" & requestDay,
                     ExampleHost.Sql("SELECT string_agg(requestid || '|' || txt_workflow_guid || '|' || dat_insert_date, ',' ORDER BY requestid) FROM ins.workflow_escalation_dtls WHERE dat_escalate_date = to_char(current_date, 'YYYY-MM-DD') AND requestid IN (961001, 961002)"))
        ' The requests stay with their group (this path records the escalation alone).
        Assert.Equal("ESC_UW,ESC_UW", ExampleHost.Sql("SELECT string_agg(grpid, ',') FROM ins.cnfgtr_request WHERE requestid IN (961001, 961002)"))

        Dim mails As List(Of String) = Directory.GetFiles(mailDir).Where(Function(f) Not before.Contains(f)).Select(Function(f) File.ReadAllText(f)).
            Where(Function(m) m.Contains("X-RcptTo: esc.manager@insurer.test")).ToList()
        Assert.Single(mails)
        Assert.Contains("Subject: Pending for Approval", mails(0))
        Assert.Contains("Dear Escalation Manager", mails(0))
    End Sub
End Class

''' <summary>
''' The SMTP stand-in (scripts/mail-sms-start.sh) for the escalation test. The GeneralServiceBL tests
''' start and stop the same stand-in in parallel, so each holds the lock .run/mail-sms-use.lock
''' while it uses it.
''' </summary>
Public Class SmtpStandIn
    Implements IDisposable
    Private ReadOnly objLock As FileStream

    Public Sub New()
        Directory.CreateDirectory(Path.Combine(ExampleHost.Root, ".run"))
        objLock = New FileStream(Path.Combine(ExampleHost.Root, ".run", "mail-sms-use.lock"), FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
        Do
            Try
                objLock.Lock(0, 1)
                Exit Do
            Catch ex As IOException
                Thread.Sleep(500)
            End Try
        Loop
        ExampleHost.Run("bash", "scripts/mail-sms-start.sh")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ExampleHost.Run("bash", "scripts/mail-sms-stop.sh")
        Finally
            objLock.Dispose()
        End Try
    End Sub
End Class
