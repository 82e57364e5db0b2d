Imports Xunit

' On an OO4O database: dbutil's ...Temp forms, UpdateStatus and RequestForceForward in a
' request of the example host, their PL/SQL blocks run by the OO4O stand-in.
<Collection("example host")>
Public Class TempFormTests
    <Fact>
    Public Sub SavesCopiesNumbersAndRaisesARequestOnTheReference()
        ' The page writes one line per call, and its first line is the new reference number that
        ' the queries below look up.
        Dim lines() As String = ExampleHost.GetPage("temp.ashx?prod=P81&module=PROPOSAL&trans=600&time=25/11/2026%2010:00:00&old=96501&user=USER8&grp=UW-GROUP&forward=96502").Split(vbLf)
        Dim strRef As String = lines(0)
        ' Each remaining line names a call and its result. getRiskSerialTemp gives 0 before the
        ' block copy and 2 after it, and the empty last entry comes from the trailing line feed.
        Assert.Equal({"SaveProductTemp 1|", "UpdateStatus 1|", "getRiskSerialTemp 0|", "Copy_Repeatable_BlocksTemp 1|", "getRiskSerialTemp 2|",
                      "GenerateNumbersTemp 1|", "InsertACDataTemp 1|", "InsertCoverwiseLEDTemp 1|", "InsertCancellationData_Temp 1|",
                      "GenerateRequestTemp 1|", "RequestForceForward ", ""}, lines.Skip(1).ToArray())
        ' The query's trans and time values are expected back as num_insert_trans_id and
        ' dat_insert_date.
        Assert.Equal("SAVED|1|600|2026-11-25 10:00", ExampleHost.Sql("SELECT status || '|' || num_repeat || '|' || num_insert_trans_id || '|' || to_char(dat_insert_date, 'YYYY-MM-DD HH24:MI') FROM ins.cnfgtr_d_all_transactions WHERE trans_id = '" & strRef & "'"))
        ' The copied repeatable block is expected under risk serial 2, the value getRiskSerialTemp
        ' returned after the copy.
        Assert.Equal("risk one", ExampleHost.Sql("SELECT txt_value FROM ins.cnfgtr_risk_grid_detail_temp WHERE num_reference_number = " & strRef & " AND num_risk_serial = 2"))
        Assert.Equal("7001", ExampleHost.Sql("SELECT num_number FROM ins.cnfgtr_ref_numbers WHERE num_reference_number = " & strRef & " AND txt_num_id = 'POLICY_NO'"))
        Assert.Equal("R|USER8", ExampleHost.Sql("SELECT request_status || '|' || userid FROM ins.cnfgtr_request WHERE trans_no = '" & strRef & "'"))
        ' Request 96502, passed as forward, becomes I, while the reference's new request stays R.
        Assert.Equal("I", ExampleHost.Sql("SELECT request_status FROM ins.cnfgtr_request WHERE requestid = 96502"))
    End Sub
End Class
