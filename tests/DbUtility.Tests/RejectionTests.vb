Imports DbUtility
Imports Xunit

' Rejection records through dbutil on the PostgreSQL stand-in.
Public Class RejectionTests
    Implements IClassFixture(Of TestDatabase)

    <Fact>
    Public Sub RejectionIsRecordedMappedClosedAndOpenOnesDeleted()
        Dim util As New dbutil()
        Dim objDb As New DataObjectClass()
        Dim msg As String = ""
        ' Clearing 9141 and 9142 lets the final count of 1 hold when the test runs again.
        objDb.ExecuteSQL("delete from ins.cnfgtr_man_sys_reject_dtls where num_reference_number in (9141, 9142)")
        ' The description is expected to lose its single quotes, and the navigation path its
        ' leading ../. The reject date is expected to be set by the call.
        Assert.Equal(1, util.cfInsertRejectionDetails("", "New Policy", 1001D, "Age 'over' limit", "UW1", 0D, "Refer", "Manual", 9141D, msg, "../uw/Risk.aspx"))
        Assert.Equal(1, util.cfInsertRejectionDetails("", "New Policy", 1002D, "Second", "UW1", 0D, "", "Manual", 9142D, msg))
        Dim row As DataRow = objDb.getSQLDataRow("select txt_reject_desc, txt_navigation_path, dat_reject_date from ins.cnfgtr_man_sys_reject_dtls where num_reference_number = 9141")
        Assert.Equal("Age over limit", row("TXT_REJECT_DESC"))
        Assert.Equal("uw/Risk.aspx", row("TXT_NAVIGATION_PATH"))
        Assert.False(IsDBNull(row("DAT_REJECT_DATE")))

        ' An unknown reference, 9149, returns 0 rather than 1 when its map node is set.
        Assert.Equal(1, util.cfUpdateRejectionMapNodeValue(9141D, "MAP-9141", msg))
        Assert.Equal(0, util.cfUpdateRejectionMapNodeValue(9149D, "MAP-9149", msg))
        ' The modify transaction id goes in as the text 77 and reads back as 77D. The close date
        ' is expected to be set.
        Assert.Equal(1, util.cfUpdateRejectionClosureDetails("MAP-9141", "UW2", "77", 9141D, msg))
        row = objDb.getSQLDataRow("select txt_reject_close_user_id, num_modify_trans_id, dat_reject_close_date from ins.cnfgtr_man_sys_reject_dtls where num_reference_number = 9141")
        Assert.Equal("UW2", row("TXT_REJECT_CLOSE_USER_ID"))
        Assert.Equal(77D, row("NUM_MODIFY_TRANS_ID"))
        Assert.False(IsDBNull(row("DAT_REJECT_CLOSE_DATE")))

        ' The closed rejection stays; only the open one under the map proposal goes.
        Assert.Equal(1, util.cfUpdateRejectionMapNodeValue(9142D, "MAP-9141", msg))
        ' Only the open rejection 9142 under MAP-9141 is deleted. The closed 9141 stays, so one
        ' row is left.
        Assert.Equal(1, util.cfDeleteRejectionDetails("MAP-9141", 9142D, msg))
        Assert.Equal(1D, objDb.getSQLDataRow("select count(*) from ins.cnfgtr_man_sys_reject_dtls where num_reference_number in (9141, 9142)")(0))
    End Sub
End Class
