Imports DbUtility
Imports Xunit

' Temp/main copies of a reference's risk data through dbutil on the PostgreSQL stand-in.
Public Class TempMainCopyTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' One connection object serves the test and the Count helper. xUnit makes a new instance for
    ''' each test.
    ''' </summary>
    Private ReadOnly objDb As New DataObjectClass()
    Private ReadOnly day As New Date(2026, 10, 5)

    ''' <summary>
    ''' Any extra condition must begin with " and", because it is appended straight after the
    ''' reference. The count comes back numeric and is cast to Integer.
    ''' </summary>
    Private Function Count(ByVal table As String, ByVal ref As Integer, Optional ByVal extra As String = "") As Integer
        Return CInt(objDb.getSQLDataRow("select count(*) from ins." & table & " where num_reference_number = " & ref & extra)(0))
    End Function

    <Fact>
    Public Sub WorkingCopyIsFetchedClearedAndWrittenBack()
        ' References 9111 to 9113 are cleared from the main and temp versions of both grids, so
        ' every count below starts from the rows inserted here.
        For Each t As String In New String() {"cnfgtr_risk_grid_detail", "cnfgtr_risk_grid_detail_temp", "cnfgtr_otherdtls_grid", "cnfgtr_otherdtls_grid_temp"}
            objDb.ExecuteSQL("delete from ins." & t & " where num_reference_number between 9111 and 9113")
        Next
        ' 9111 gets two main risk rows, in sections 1 and 2. 9113 gets one row, so finalizing it
        ' later has something to update.
        objDb.ExecuteSQL("insert into ins.cnfgtr_risk_grid_detail (num_reference_number, dat_reference_date, num_risk_serial, blk_id, num_section_id, txt_value) values (9111, date '2026-10-05', 1, 1, 1, 'car'), (9111, date '2026-10-05', 1, 2, 2, 'van'), (9113, date '2026-10-05', 1, 1, 1, 'bike')")
        objDb.ExecuteSQL("insert into ins.cnfgtr_otherdtls_grid (num_reference_number, dat_reference_date, num_risk_serial, blk_id, num_section_id, txt_value) values (9111, date '2026-10-05', 1, 1, 1, 'driver')")
        Dim util As New dbutil()
        Dim msg As String = ""

        ' The fetch copies both grids to temp: 2 risk rows and 1 other-details row.
        Assert.True(util.FetchFromMainToTempTable("9111", day, "NEWPOLICY"))
        Assert.Equal(2, Count("cnfgtr_risk_grid_detail_temp", 9111))
        Assert.Equal(1, Count("cnfgtr_otherdtls_grid_temp", 9111))
        ' Clearing with "2" leaves one of the two temp risk rows.
        Assert.True(util.RemoveFromTempTableForRiskClear("9111", day, "2"))
        Assert.Equal(1, Count("cnfgtr_risk_grid_detail_temp", 9111))

        ' 9111's temp rows become 9112's main rows, and the temp copy stays, as the next count
        ' checks.
        Assert.Equal(1, util.InsertTempToTabWithoutTempRemove("9112", day, "9111", day, msg, objDb))
        Assert.Equal(1, Count("cnfgtr_risk_grid_detail", 9112))
        Assert.Equal(1, Count("cnfgtr_risk_grid_detail_temp", 9111))
        ' The selected copy with "2" writes no other-details row for 9113.
        Assert.Equal(1, util.InsertSelectedTempToTab("9113", day, "9111", day, msg, objDb, "2"))
        Assert.Equal(0, Count("cnfgtr_otherdtls_grid", 9113))
        ' Finalizing sets dat_section_date to the given day. It returns 1 for 9112 and 9113, which
        ' have main rows, and 0 for 9119, which has none.
        Assert.Equal(1, util.UpdateSectionDateAfterPackageFinalize("9112", day, msg, objDb))
        Assert.Equal(1, Count("cnfgtr_risk_grid_detail", 9112, " and dat_section_date = date '2026-10-05'"))
        Assert.Equal(1, util.UpdateSectionDateAfterPackageFinalize("9113", day, msg, objDb))
        Assert.Equal(0, util.UpdateSectionDateAfterPackageFinalize("9119", day, msg, objDb))

        ' Both temp grids of 9111 are emptied. A non-numeric reference returns False rather than
        ' throwing.
        Assert.True(util.RemoveDataFromTemporaryTable("9111", day))
        Assert.Equal(0, Count("cnfgtr_otherdtls_grid_temp", 9111))
        Assert.False(util.RemoveDataFromTemporaryTable("x", day))
        ' The risk fetch brings both main rows back into the risk temp grid but none into the
        ' other-details grid.
        Assert.True(util.FetchFromTabToTempForRiskFetch("9111", day))
        Assert.Equal(2, Count("cnfgtr_risk_grid_detail_temp", 9111))
        Assert.Equal(0, Count("cnfgtr_otherdtls_grid_temp", 9111))
        Assert.Equal(1, util.RemoveDataFromMainTable("9112", day, msg, objDb))
        Assert.Equal(0, Count("cnfgtr_risk_grid_detail", 9112))
    End Sub
End Class
