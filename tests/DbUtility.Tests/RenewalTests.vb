Imports DbUtility
Imports Xunit

' Renewal helpers through dbutil on the PostgreSQL stand-in.
Public Class RenewalTests
    Implements IClassFixture(Of TestDatabase)

    <Fact>
    Public Sub PreviousReferencesFollowTheMap()
        Dim objDb As New DataObjectClass()
        objDb.ExecuteSQL("delete from ins.cnfgtr_trans_map where txt_new_id in ('9132', '9133')")
        objDb.ExecuteSQL("delete from ins.cnfgtr_d_all_transactions where trans_id = 9131")
        ' The map chains 9133 to 9132 (ENDT) and 9132 to 9131 (RENEW). Only 9131 has a transaction
        ' row, dated 2025-10-07.
        objDb.ExecuteSQL("insert into ins.cnfgtr_trans_map (txt_new_id, txt_parent_id, txt_status) values ('9132', '9131', 'RENEW'), ('9133', '9132', 'ENDT')")
        objDb.ExecuteSQL("insert into ins.cnfgtr_d_all_transactions (trans_id, trans_date, prod_indx, status) values (9131, date '2025-10-07', 'P81', 'POLICY')")
        Dim util As New dbutil()

        ' GetPrevRefNo goes one step up the map and gives an empty string for the root 9131.
        ' GetPrevRefNoService reaches 9131 from 9133, two steps up.
        Assert.Equal("9132", util.GetPrevRefNo("9133"))
        Assert.Equal("", util.GetPrevRefNo("9131"))
        Assert.Equal("9131", util.GetPrevRefNoService("9133"))
        ' The last completed transaction for 9133 is 9131 with its trans_date. A reference with
        ' nothing above it gives two empty strings.
        Dim last As String() = util.GetLastCompletedTransDetails("9133")
        Assert.Equal("9131", last(0))
        Assert.Equal(New Date(2025, 10, 7), CDate(last(1)))
        Assert.Equal(New String() {"", ""}, util.GetLastCompletedTransDetails("9131"))
    End Sub

    <Fact>
    Public Sub RenewalRecalculationsRunOnlyForARenewal()
        ' No rows are set up here; only the status decides the result. The lower-case renewpolicy
        ' also counts as a renewal, while NEWPOLICY returns False.
        Dim util As New dbutil()
        Dim day As New Date(2026, 10, 7)
        Assert.True(util.UpdateAgeThirdGridRenewal("9133", day, 1, "RENEWPOLICY", True))
        Assert.True(util.UpdateThirdGridDataInRenewal("9133", day, "P81", "renewpolicy"))
        Assert.False(util.UpdateThirdGridDataInRenewal("9133", day, "P81", "NEWPOLICY"))
    End Sub
End Class
