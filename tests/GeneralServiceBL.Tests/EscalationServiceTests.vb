Imports Xunit

' EscalationService. The range of pending requests (status I, module M..., with their
' proposal) over requests the test inserts, and ApprovalEscalate moving requests to their parent
' group, recording the escalation and mailing the parent group's users at the SMTP stand-in.
<Collection("MailSms")>
Public Class EscalationServiceTests
    Private ReadOnly standIns As MailSmsStandIns

    Public Sub New(ByVal fixture As MailSmsStandIns)
        standIns = fixture
    End Sub

    ''' <summary>
    ''' Binds the values in order as :p0, :p1, ... with OracleParameter on the test connection
    ''' string, and opens a new DataObjectClass for each statement.
    ''' </summary>
    Private Shared Sub Execute(ByVal sql As String, ByVal ParamArray values() As Object)
        Call New DbUtility.DataObjectClass(TestDatabase.ConnString).ExecuteSQL(sql, values.Select(Function(v, i) CType(New System.Data.OracleClient.OracleParameter("p" & i, v), IDataParameter)).ToArray())
    End Sub

    ''' <summary>
    ''' Deletes any request, proposal or escalation row an earlier run left under the same id, then
    ''' inserts the request afresh in group ESB_UW, dated three days back, with trans_no
    ''' requestId*100 (962001 gives 96200100). The proposal, when asked for, uses that same number
    ''' as its reference, which links the request to it.
    ''' </summary>
    Private Shared Sub AddRequest(ByVal requestId As Integer, ByVal moduleIndex As Object, ByVal status As String, ByVal withProposal As Boolean)
        Execute("DELETE FROM ins.cnfgtr_request WHERE requestid = :p0", requestId)
        Execute("DELETE FROM ins.gen_prop_information_tab WHERE num_reference_number = :p0", requestId * 100)
        Execute("DELETE FROM ins.workflow_escalation_dtls WHERE requestid = :p0", requestId)
        ' :p2 is bound to both trans_date and generate_date, so the escalation test can see
        ' generate_date move from three days back to today.
        Execute("INSERT INTO ins.cnfgtr_request (requestid, trans_no, trans_date, office_code, grpid, remarks, request_status, moduleindx, generate_date) VALUES (:p0, :p1, :p2, 11, 'ESB_UW', :p3, :p4, :p5, :p2)",
                requestId, (requestId * 100).ToString(), DateTime.Today.AddDays(-3), "Request " & requestId, status, moduleIndex)
        If withProposal Then Execute("INSERT INTO ins.gen_prop_information_tab (num_reference_number, dat_reference_date) VALUES (:p0, :p1)", requestId * 100, DateTime.Today.AddDays(-3))
    End Sub

    <Fact>
    Public Sub RangesCoverThePendingRequestsWithTheirProposal()
        ' Four pending M1 requests with a proposal make the expected range. 962011 has no
        ' proposal, 962012 has status A and 962013 has module P1, so none of these three may fall
        ' into the range.
        For Each id As Integer In {962001, 962003, 962007, 962010}
            AddRequest(id, "M1", "I", True)
        Next
        AddRequest(962011, "M1", "I", False)
        AddRequest(962012, "M1", "A", True)
        AddRequest(962013, "P1", "I", True)

        Dim service As New EscalationService()
        ' The absolute lookup sets the absolute bounds and also the working Min/Max, all to
        ' 962001..962010.
        Assert.True(service.GetAssignAbsoluteMinMaxRequestID())
        Assert.Equal({962001, 962010, 962001, 962010}, {service.AbsoluteMinRequestID, service.AbsoluteMaxRequestID, service.MinRequestID, service.MaxRequestID})
        ' With 0 the working range stays 962001..962010. After MinRequestID is moved to 962003,
        ' the argument 2 takes two qualifying requests from there (962003, 962007), so the range
        ' ends at 962007.
        Assert.True(service.GetAssignMinMaxRequestID(0))
        Assert.Equal({962001, 962010}, {service.MinRequestID, service.MaxRequestID})
        service.MinRequestID = 962003
        Assert.True(service.GetAssignMinMaxRequestID(2))
        Assert.Equal({962003, 962007}, {service.MinRequestID, service.MaxRequestID})
        Assert.Equal("", service.ErrorText)

        ' No pending request from here on: the lookup fails and says why.
        service.MinRequestID = 962011
        ' From 962011 upward no request qualifies, and the failure shows up as a cast error in
        ' ErrorText rather than as an empty range.
        Assert.False(service.GetAssignMinMaxRequestID(2))
        Assert.Contains("InvalidCastException", service.ErrorText)
    End Sub

    <Fact>
    Public Sub ApprovalEscalateMovesTheRequestsToTheParentGroupAndMailsIt()
        ' Replaces the parent group's one user, so there is exactly one recipient with a known
        ' name and mail. The count taken before the call keeps mails from earlier runs out of the
        ' check.
        Execute("DELETE FROM confsys.cnfgtr_user_dtls WHERE userid = 'esb_manager'")
        Execute("DELETE FROM cnfgtr_grp_user WHERE userid = 'esb_manager'")
        Execute("INSERT INTO confsys.cnfgtr_user_dtls (userid, username, txt_email) VALUES ('esb_manager', 'Approval Manager', 'esb.manager@insurer.test')")
        Execute("INSERT INTO cnfgtr_grp_user (grpid, userid) VALUES ('ESB_MANAGER', 'esb_manager')")
        ' Nothing leaves moduleindx null, and neither request has a proposal row.
        AddRequest(962101, Nothing, "I", False)
        AddRequest(962102, Nothing, "I", False)
        Dim before As Integer = standIns.Mails("X-RcptTo: esb.manager@insurer.test").Count

        ' Each request id, as text, is mapped to the group it is escalated to.
        Assert.True(New EscalationService().ApprovalEscalate(New Dictionary(Of String, String) From {{"962101", "ESB_MANAGER"}, {"962102", "ESB_MANAGER"}}))

        ' Each escalated request now sits in the parent group, with both generate_date and
        ' dat_modify_date stamped today.
        Dim requests As DataTable = New DbUtility.DataObjectClass(TestDatabase.ConnString).getSQLDataTable("SELECT requestid, grpid, generate_date, dat_modify_date FROM ins.cnfgtr_request WHERE requestid IN (962101, 962102) ORDER BY requestid")
        Assert.All(requests.Rows.Cast(Of DataRow), Sub(r)
                                                        Assert.Equal("ESB_MANAGER", r("grpid"))
                                                        Assert.Equal(DateTime.Today, CDate(r("generate_date")).Date)
                                                        Assert.Equal(DateTime.Today, CDate(r("dat_modify_date")).Date)
                                                    End Sub)
        ' One escalation record per request. The workflow guid is the request's trans_no (962101
        ' gives 96210100), the child group is the former ESB_UW, the escalate date is today, and
        ' the insert date keeps the request's original date from three days back.
        Dim records As DataTable = New DbUtility.DataObjectClass(TestDatabase.ConnString).getSQLDataTable("SELECT requestid, txt_workflow_guid, txt_child_group, txt_escalate_group, dat_escalate_date, dat_insert_date FROM ins.workflow_escalation_dtls WHERE requestid IN (962101, 962102) ORDER BY requestid")
        Assert.Equal(2, records.Rows.Count)
        For Each r As DataRow In records.Rows
            Assert.Equal((CInt(r("requestid")) * 100).ToString(), r("txt_workflow_guid"))
            Assert.Equal({"ESB_UW", "ESB_MANAGER"}, {CStr(r("txt_child_group")), CStr(r("txt_escalate_group"))})
            Assert.Equal({DateTime.Today, DateTime.Today.AddDays(-3)}, {CDate(r("dat_escalate_date")), CDate(r("dat_insert_date"))})
        Next

        ' The two requests escalated to the same group yield a single added mail for its user, not
        ' one per request.
        Dim mails As List(Of String) = standIns.Mails("X-RcptTo: esb.manager@insurer.test")
        Assert.Equal(before + 1, mails.Count)
        Assert.Contains(mails, Function(m) m.Contains("Subject: Pending for Approval") AndAlso m.Contains("Dear Approval Manager"))
    End Sub

    <Fact>
    Public Sub EscalationOutsideAWebRequestRunsItsWorkflowToo()
        ' Loads the example requests with psql into the conf database on ORA_PG_PORT, or 55432
        ' when that is unset. ON_ERROR_STOP makes psql stop at the first failing statement.
        TestDatabase.Run("psql", "-q -v ON_ERROR_STOP=1 ""host=127.0.0.1 port=" & If(Environment.GetEnvironmentVariable("ORA_PG_PORT"), "55432") & " user=postgres password=postgres dbname=conf"" -f examples/WebHost/escalation-requests.sql")
        ' Called directly, with no web request around it, the escalation must still move 961001
        ' and 961002 to ESC_MANAGER, read back below as one aggregated string.
        Call New GeneralService().EscalateApprovalDefinition()
        Assert.Equal("961001 ESC_MANAGER,961002 ESC_MANAGER", ServiceHost.Row("SELECT string_agg(requestid || ' ' || txt_escalate_group, ',' ORDER BY requestid) FROM ins.workflow_escalation_dtls WHERE requestid IN (961001, 961002)")(0))
    End Sub
End Class
