Imports Xunit

' Sign in: Initialize, Authenticate (3 and 8 arguments) and AuthenticateRI through GeneralService,
' with what they leave in AuthenticationToken, AuthenticationSessionID and AuthenticationError.
<Collection("password service")>
Public Class SignInTests
    Implements IClassFixture(Of ServiceHost)

    <Fact>
    Public Sub SignInTakesItsConnectionFromThePasswordServiceAndRegistersTheToken()
        ' Initialize is Shared and runs before any instance exists. With only ConfigConnString set
        ' to "conf", the connection string asserted below is built from user ins, password ins,
        ' Data Source conf and max pool size 10.
        GeneralService.Initialize()
        Dim objService As New GeneralService() With {.ConfigConnString = "conf"}
        ' The user id is given in lower case and the password padded with spaces, yet the sign-in
        ' must succeed and the rows below must hold GSBL_TEST. AuthenticationError is the
        ' assertion message, so a refusal shows its reason.
        Assert.True(objService.Authenticate("gsbl_test", " Secret#1 ", "SIGNIN"), objService.AuthenticationError)
        Dim strToken As String = objService.AuthenticationToken
        Assert.Equal("User ID=ins;Password=ins;Data Source=conf;max pool size=10", objService.ActualConnString)
        ' ServiceHost.Row binds the following argument to :p0 and returns one row. Values are
        ' compared as text, so the active flag reads "1".
        Dim rowAuth As DataRow = ServiceHost.Row("select txt_user_id, auth_type, num_is_active from ins.service_user_auth where txt_auth_token = :p0", strToken)
        Assert.Equal({"GSBL_TEST", "SIGNIN", "1"}, rowAuth.ItemArray.Select(Function(v) v.ToString()))
        ' The user log row links the new token to the same session id that the service reports in
        ' AuthenticationSessionID.
        Dim rowLog As DataRow = ServiceHost.Row("select sessionid, source from ins.cnfgtr_user_log where userid = 'GSBL_TEST' and tokenid = :p0", strToken)
        Assert.Equal({objService.AuthenticationSessionID, "SIGNIN"}, rowLog.ItemArray.Select(Function(v) v.ToString()))
        Assert.NotNull(ServiceHost.Row("select 1 from ins.service_transaction_log where servicemethod = 'Authenticate' and servicetokenid = :p0", strToken))
    End Sub

    <Fact>
    Public Sub AuthenticateRIConnectsAsTheRIUser()
        ' The set-up is the same as for Authenticate, but the expected connection string uses user
        ' reins in place of ins. The token is still registered under the given auth type.
        Dim objService As New GeneralService() With {.ConfigConnString = "conf"}
        Assert.True(objService.AuthenticateRI("GSBL_TEST", "Secret#1", "SIGNIN_RI"), objService.AuthenticationError)
        Assert.Equal("User ID=reins;Password=reins;Data Source=conf;max pool size=10", objService.ActualConnString)
        Assert.NotNull(ServiceHost.Row("select 1 from ins.service_user_auth where auth_type = 'SIGNIN_RI' and txt_auth_token = :p0", objService.AuthenticationToken))
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefusedWithItsReason()
        Dim objService As New GeneralService() With {.ActualConnString = TestDatabase.ConnString}
        Assert.False(objService.Authenticate("GSBL_TEST", "Secret#2", "SIGNIN_BAD"))
        ' A refusal leaves "-1" as the token. Row returns Nothing because no auth row exists for
        ' this auth type.
        Assert.Equal("-1", objService.AuthenticationToken)
        Assert.Contains("Invalid User ID or Password", objService.AuthenticationError)
        Assert.Null(ServiceHost.Row("select 1 from ins.service_user_auth where auth_type = 'SIGNIN_BAD'"))
    End Sub

    <Fact>
    Public Sub TokenIsReusedWhileValidAndReplacedOnceExpired()
        Dim objService As New GeneralService() With {.ActualConnString = TestDatabase.ConnString}
        ' ServiceHost.SignIn returns the token of a sign-in in the given context. Asking again
        ' while that token is active returns the same token.
        Dim strFirst As String = ServiceHost.SignIn(objService, "SIGNIN_EXP")
        Assert.Equal(strFirst, ServiceHost.SignIn(objService, "SIGNIN_EXP"))
        ' LoggedUserTimeOut is 30 minutes.
        ServiceHost.Exec("update ins.service_user_auth set dat_modify_date = dat_modify_date - interval '29 minutes' where txt_auth_token = :p0", strFirst)
        Assert.Equal(strFirst, ServiceHost.SignIn(objService, "SIGNIN_EXP"))
        ' Whether or not the reuse just before refreshed dat_modify_date, the token is now at
        ' least 31 minutes old, past the 30-minute limit, so the next sign-in must issue a new
        ' token.
        ServiceHost.Exec("update ins.service_user_auth set dat_modify_date = dat_modify_date - interval '31 minutes' where txt_auth_token = :p0", strFirst)
        Dim strSecond As String = ServiceHost.SignIn(objService, "SIGNIN_EXP")
        Assert.NotEqual(strFirst, strSecond)
        ' The expired token keeps its row with num_is_active 0. The column reads back as Decimal,
        ' hence 0D.
        Assert.Equal(0D, ServiceHost.Row("select num_is_active from ins.service_user_auth where txt_auth_token = :p0", strFirst)(0))
    End Sub

    <Fact>
    Public Sub EachAuthTypeSignsInByItsOwnRule()
        Dim objService As New GeneralService() With {.ActualConnString = TestDatabase.ConnString}
        ' Remote, Wcf, GC and Designer by name in any case; Designer's token is registered inactive.
        For Each strContext As String In {"remote", "WCF", "Gc", "Designer"}
            Dim strToken As String = ServiceHost.SignIn(objService, strContext)
            Dim rowAuth As DataRow = ServiceHost.Row("select auth_type, num_is_active from ins.service_user_auth where txt_auth_token = :p0", strToken)
            ' Of these contexts only Designer leaves an inactive row (0); the others are active
            ' (1).
            Assert.Equal(If(strContext = "Designer", 0D, 1D), rowAuth(1))
            ' The auth type is compared ignoring case, since a value such as "remote" or "Gc" may
            ' be stored in another case.
            Assert.Equal(strContext, rowAuth(0).ToString(), StringComparer.OrdinalIgnoreCase)
        Next
        ' "SL-CONF-<session>" signs in through an open session of the user.
        ServiceHost.SignIn(objService, "SIGNIN_SL")
        ' The password is "SL-CONF-" followed by the session id left by the SIGNIN_SL sign-in. A
        ' session id with no open session is refused.
        Assert.True(objService.Authenticate("GSBL_TEST", "SL-CONF-" & objService.AuthenticationSessionID, "Wcf"), objService.AuthenticationError)
        Assert.False(objService.Authenticate("GSBL_TEST", "SL-CONF-987654321", "Wcf"))
        ' The 8-argument form ends the user's active GC token before it signs in again.
        Assert.True(objService.Authenticate("GSBL_TEST", "Secret#1", "GC", TestDatabase.ConnString, "", "0", "127.0.0.1", "127.0.0.1"))
        ' The token is read now because the second call replaces AuthenticationToken.
        Dim strGC As String = objService.AuthenticationToken
        Assert.True(objService.Authenticate("GSBL_TEST", "Secret#1", "GC", TestDatabase.ConnString, "", "0", "127.0.0.1", "127.0.0.1"))
        Dim strGC2 As String = objService.AuthenticationToken
        Assert.NotEqual(strGC, strGC2)
        ' The first GC token is now inactive, and the user log row of the second token records the
        ' IP argument that was passed.
        Assert.Equal(0D, ServiceHost.Row("select num_is_active from ins.service_user_auth where txt_auth_token = :p0", strGC)(0))
        Assert.Equal("127.0.0.1", ServiceHost.Row("select ip from ins.cnfgtr_user_log where tokenid = :p0", strGC2)(0))
    End Sub
End Class
