Imports DbUtility
Imports Xunit

' Risk and block serials through dbutil on the PostgreSQL stand-in.
Public Class RiskSerialTests
    Implements IClassFixture(Of TestDatabase)

    ' The reference a caller hands over (INS.REFERENCE_TYP's members that getRiskSerial reads).
    Public Class Reference
        ''' <summary>
        ''' These are public fields, set through object initialisers in the test below.
        ''' </summary>
        Public REFERENCE_NUM As Decimal, REFERENCE_DATE As Date
    End Class

    <Fact>
    Public Sub BlocksAreCopiedToANewRiskAndSerialsFollow()
        Dim objDb As New DataObjectClass()
        Dim day As New Date(2026, 10, 26)
        For Each t As String In New String() {"cnfgtr_risk_grid_detail", "cnfgtr_risk_grid_detail_temp", "cnfgtr_risk_serial"}
            ' References 9121 to 9123 are cleared from both grids and the serial table, so counts
            ' and serials start from nothing on each run.
            objDb.ExecuteSQL("delete from ins." & t & " where num_reference_number between 9121 and 9123")
        Next
        For Each t As String In New String() {"cnfgtr_risk_grid_detail", "cnfgtr_risk_grid_detail_temp"}
            ' Reference 9121 gets blocks 1 and 2 of risk serial 1 in both the main grid and the
            ' temp grid.
            objDb.ExecuteSQL("insert into ins." & t & " (num_reference_number, dat_reference_date, num_risk_serial, blk_id, num_section_id) values (9121, date '2026-10-26', 1, 1, 1), (9121, date '2026-10-26', 1, 2, 1)")
        Next
        Dim util As New dbutil()
        Dim msg As String = ""

        Assert.Equal(1, util.Copy_Repeatable_Blocks("9121", "2026-10-26", "9122", "2026-10-26", 1, 2, "Y", msg, objDb))
        ' The second copy must still leave two temp rows for 9122 serial 2, so repeating the copy
        ' does not add rows.
        Assert.Equal(1, util.Copy_Repeatable_Blocks("9121", "2026-10-26", "9122", "2026-10-26", 1, 2, "Y", msg, objDb))
        Assert.Equal(2D, objDb.getSQLDataRow("select count(*) from ins.cnfgtr_risk_grid_detail_temp where num_reference_number = 9122 and num_risk_serial = 2")(0))
        ' The serial for 9122 is 2 after the copy to serial 2. 9123 has none, so it gives 0 until
        ' updateRiskSerial takes 9122's serial over and returns 2.
        Assert.Equal(2, util.getRiskSerial(New Reference With {.REFERENCE_NUM = 9122, .REFERENCE_DATE = day}, msg, objDb))
        Assert.Equal(0, util.getRiskSerial(New Reference With {.REFERENCE_NUM = 9123, .REFERENCE_DATE = day}, msg, objDb))
        Assert.Equal(2, util.updateRiskSerial("9123", "9122", day, msg, objDb))
        Assert.Equal(2, util.getRiskSerial(New Reference With {.REFERENCE_NUM = 9123, .REFERENCE_DATE = day}, msg, objDb))

        ' ADD gives 3 after blocks 1 and 2. MODIFY returns the given id when that block exists,
        ' and -1 with a message when it does not.
        Assert.Equal(3, util.GetBlockIDForBlockAddModify("9121", day, "9122", day, "ADD", 0, msg, objDb))
        Assert.Equal(2, util.GetBlockIDForBlockAddModify("9121", day, "9122", day, "MODIFY", 2, msg, objDb))
        Assert.Equal(-1, util.GetBlockIDForBlockAddModify("9121", day, "9122", day, "MODIFY", 7, msg, objDb))
        Assert.Equal("Block 7 not found", msg)

        Assert.True(util.UpdateModifiedOrAddedBlockID("9122", day, 2))
        ' The temp block ids of 9122 were 1 and 2; after the update with 2 they are expected to
        ' read 0,1.
        Assert.Equal("0,1", objDb.getSQLDataRow("select string_agg(blk_id::text, ',' order by blk_id) from ins.cnfgtr_risk_grid_detail_temp where num_reference_number = 9122")(0))
    End Sub
End Class
