Imports Xunit

' Checks: IsAuthenticated, GetAuthenticatedUser and IsAuthorized through GeneralService.
Public Class ChecksTests
    Implements IClassFixture(Of ServiceHost)

    <Fact>
    Public Sub TokenChecksKnowOnlyTheSignedInUsersToken()
        Dim objService As New GeneralService() With {.ActualConnString = TestDatabase.ConnString}
        Dim strToken As String = ServiceHost.SignIn(objService, "CHECKS")
        ' The user id given in lower case still matches, and GetAuthenticatedUser returns it
        ' upper-cased.
        Assert.True(objService.IsAuthenticated(New Hashtable From {{"UserId", "gsbl_test"}, {"TokenId", strToken}, {"Method", "ChecksTest"}}))
        Assert.Equal("GSBL_TEST", objService.GetAuthenticatedUser(strToken))
        ' An unknown token, and no token at all.
        Dim strUnknown As String = Guid.NewGuid().ToString()
        Assert.False(objService.IsAuthenticated(New Hashtable From {{"UserId", "GSBL_TEST"}, {"TokenId", strUnknown}, {"Method", "ChecksTest"}}))
        Assert.Equal("", objService.GetAuthenticatedUser(strUnknown))
        Assert.False(objService.IsAuthenticated(New Hashtable From {{"UserId", "GSBL_TEST"}, {"Method", "ChecksTest"}}))
        ' A token that has not been used for longer than LoggedUserTimeOut is ended.
        ServiceHost.Exec("update ins.service_user_auth set dat_modify_date = dat_modify_date - interval '31 minutes' where txt_auth_token = :p0", strToken)
        Assert.False(objService.IsAuthenticated(New Hashtable From {{"UserId", "GSBL_TEST"}, {"TokenId", strToken}}))
        Assert.Equal(0D, ServiceHost.Row("select num_is_active from ins.service_user_auth where txt_auth_token = :p0", strToken)(0))
    End Sub

    <Fact>
    Public Sub UserIsAuthorizedForTheSectionsOfHisGroupOnly()
        Dim objService As New GeneralService() With {.ActualConnString = TestDatabase.ConnString}
        ' Case is ignored and the comma-separated list passes if one section matches. GSBL_OTHER,
        ' GSBL_DIRECT and GSBL_BARRED are each refused, as is an unknown user.
        Assert.True(objService.IsAuthorized("gsbl_test", "gsbl_section", "PRD"))
        Assert.True(objService.IsAuthorized("GSBL_TEST", "GSBL_OTHER,GSBL_SECTION", "PRD"))
        Assert.False(objService.IsAuthorized("GSBL_TEST", "GSBL_OTHER", "PRD"))
        Assert.False(objService.IsAuthorized("GSBL_TEST", "GSBL_DIRECT", "PRD"))
        Assert.False(objService.IsAuthorized("GSBL_TEST", "GSBL_BARRED", "PRD"))
        Assert.False(objService.IsAuthorized("GSBL_NOBODY", "GSBL_SECTION", "PRD"))
    End Sub
End Class
