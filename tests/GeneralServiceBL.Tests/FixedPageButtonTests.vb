Imports Xunit

' FixedPageDisableButtons.IsButtonDisable over CONFSYS.CNFGTR_FIXED_PAGE_BTN_DISABLE.
Public Class FixedPageButtonTests
    Implements IClassFixture(Of TestDatabase)

    <Fact>
    Public Sub AConfiguredRowGivesFalseAndNoRowGivesTrue()
        Dim objButtons As New FixedPageDisableButtons()
        ' Rows of testdb.sql: SAVE in NEW with sub mode NONE and no endorsement; SAVE in ENDT, sub mode EXT, endorsement E01.
        Assert.False(objButtons.IsButtonDisable("T19", "SAVE", "NEW", "", Nothing, "PROPOSAL"))
        Assert.False(objButtons.IsButtonDisable("T19", "SAVE", "ENDT", "EXT", "E01", "PROPOSAL"))
        Assert.True(objButtons.IsButtonDisable("T19", "SAVE", "ENDT", "EXT", "E02", "PROPOSAL"))
        Assert.True(objButtons.IsButtonDisable("T19", "SAVE", "NEW", "EXT", "", "PROPOSAL"))
        Assert.True(objButtons.IsButtonDisable("T19", "PRINT", "NEW", "", "", "PROPOSAL"))
    End Sub
End Class
