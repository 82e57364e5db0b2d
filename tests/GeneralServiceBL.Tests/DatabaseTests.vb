Imports Xunit

' GeneralServiceBL's own rules that read the PostgreSQL stand-in.
Public Class DatabaseTests
    Implements IClassFixture(Of TestDatabase)

    <Fact>
    Public Sub LoginNeedsTheStoredPasswordAndGivesTheGroup()
        ' DoLogin succeeds with the stored password and fails when only the letter case differs,
        ' so the comparison is case-sensitive. GetUserRole gives the user's group, and ErrorText
        ' stays empty after these calls.
        Dim objLogin As New LOGON.ClsLogin(TestDatabase.ConnString)
        Assert.True(objLogin.DoLogin("GSBL_TEST", "Secret#1"))
        Assert.False(objLogin.DoLogin("GSBL_TEST", "secret#1"))
        Assert.Equal("UW_APPROVER", objLogin.GetUserRole("GSBL_TEST"))
        Assert.Equal("", objLogin.ErrorText)
    End Sub

    <Fact>
    Public Sub CurrencyAmountIsRoundedByUnitF00006()
        ' 10.125 comes back as 10.13, so the amount is rounded to two places with the midpoint
        ' going up, not to even.
        Dim objResult As GeneralServiceResult = New GeneralService().ConvertCurrency(New Currency With {.CurrencySymbol = "INR"}, New Currency With {.CurrencySymbol = "USD"}, 10.125, False)
        Assert.Equal(10.13, objResult.CurrencyAmount)
    End Sub
End Class
