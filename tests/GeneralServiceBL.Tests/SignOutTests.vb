Imports Xunit

' Sign out: LogOutUser and DeActivateServiceToken through GeneralService.
Public Class SignOutTests
    Implements IClassFixture(Of ServiceHost)

    <Fact>
    Public Sub LogOutEndsTheSessionAndTheToken()
        Dim objService As New GeneralService() With {.ActualConnString = TestDatabase.ConnString}
        ' With the token, and without it (the user's active token in that context is found).
        Dim strToken As String = ServiceHost.SignIn(objService, "SIGNOUT")
        Assert.True(objService.LogOutUser("gsbl_test", "SIGNOUT", strToken))
        Dim strToken2 As String = ServiceHost.SignIn(objService, "SIGNOUT2")
        objService.LogOutUser("GSBL_TEST", "SIGNOUT2")
        For Each strEnded As String In {strToken, strToken2}
            Assert.Equal(0D, ServiceHost.Row("select num_is_active from ins.service_user_auth where txt_auth_token = :p0", strEnded)(0))
            Assert.False(IsDBNull(ServiceHost.Row("select loggedoff from ins.cnfgtr_user_log where tokenid = :p0", strEnded)(0)))
            Assert.False(objService.IsAuthenticated(New Hashtable From {{"UserId", "GSBL_TEST"}, {"TokenId", strEnded}}))
        Next
        ' A new sign-in in that context gets a new token.
        Assert.NotEqual(strToken, ServiceHost.SignIn(objService, "SIGNOUT"))
    End Sub

    <Fact>
    Public Sub DeActivatedTokenIsNoLongerValid()
        Dim objService As New GeneralService() With {.ActualConnString = TestDatabase.ConnString}
        Dim strToken As String = ServiceHost.SignIn(objService, "DEACTIVATE")
        Assert.True(objService.DeActivateServiceToken(strToken))
        Assert.Equal(0D, ServiceHost.Row("select num_is_active from ins.service_user_auth where txt_auth_token = :p0", strToken)(0))
        Assert.Equal("", objService.GetAuthenticatedUser(strToken))
        Assert.False(objService.IsAuthenticated(New Hashtable From {{"TokenId", strToken}}))
        ' No token, or no connection string to reach it with: nothing is done.
        Assert.False(objService.DeActivateServiceToken(Nothing))
        Assert.False(New GeneralService().DeActivateServiceToken(strToken))
    End Sub
End Class
