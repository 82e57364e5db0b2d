Imports Xunit

' Batch services: RegisterBatchService, a batch sign-in with what it gave, DeactivateBatchService
' and UnregisterBatchService through GeneralService.
Public Class BatchServiceTests
    Implements IClassFixture(Of ServiceHost)

    <Fact>
    Public Sub RegisteredBatchSignsInUntilDeactivatedAndUnregistered()
        Dim objService As New GeneralService() With {.ActualConnString = TestDatabase.ConnString}
        ' A registration returns a token with the BATCH-CONF- prefix. A refusal returns "-1"
        ' instead, as the second test shows.
        Dim strBatchToken As String = objService.RegisterBatchService("GSBL_BATCH1", "gsbl_batchusr")
        Assert.StartsWith("BATCH-CONF-", strBatchToken)
        ' On success, Authenticate puts an access token carrying the batch id into
        ' AuthenticationToken. AuthenticationError is shown if it fails.
        Assert.True(objService.Authenticate("GSBL_BATCH1", strBatchToken, "NIGHTLY"), objService.AuthenticationError)
        Dim strAccess As String = objService.AuthenticationToken
        Assert.StartsWith("BATCH-CONF-GSBL_BATCH1-", strAccess)
        ' The access token is accepted with a method name. The user registered as gsbl_batchusr is
        ' returned upper-cased.
        Assert.True(objService.IsAuthenticated(New Hashtable From {{"TokenId", strAccess}, {"Method", "Nightly"}}))
        Assert.Equal("GSBL_BATCHUSR", objService.GetAuthenticatedUser(strAccess))
        ' Deactivation needs the batch, the user, the batch token and the access token. Afterwards
        ' both the batch sign-in and the access token fail, though the row stays until
        ' UnregisterBatchService deletes it.
        Assert.True(objService.DeactivateBatchService("GSBL_BATCH1", "GSBL_BATCHUSR", strBatchToken, strAccess))
        Assert.False(objService.Authenticate("GSBL_BATCH1", strBatchToken, "NIGHTLY"))
        Assert.False(objService.IsAuthenticated(New Hashtable From {{"TokenId", strAccess}}))
        Assert.True(objService.UnregisterBatchService("GSBL_BATCH1", "GSBL_BATCHUSR", strBatchToken, strAccess))
        Assert.Null(ServiceHost.Row("select 1 from ins.batch_service_auth where txt_batch_id = 'GSBL_BATCH1'"))
    End Sub

    <Fact>
    Public Sub BatchRegistrationAndSignInKeepTheirRules()
        Dim objService As New GeneralService() With {.ActualConnString = TestDatabase.ConnString}
        ' Only an active batch user within his dates may register a batch.
        Assert.Equal("-1", objService.RegisterBatchService("GSBL_BATCH2", "GSBL_TEST"))
        ' The token expires after BatchValidityDays and BatchValidityMins (7 days when both are 0).
        Dim strToken7 As String = objService.RegisterBatchService("GSBL_BATCH3", "GSBL_BATCHUSR")
        Assert.NotNull(ServiceHost.Row("select 1 from ins.batch_service_auth where txt_batch_id = 'GSBL_BATCH3' and dat_expiry_date between localtimestamp + interval '6 days 23 hours' and localtimestamp + interval '7 days'"))
        ' With 5 minutes, the window of 4 to 5 minutes allows for the time taken since
        ' registration.
        objService.BatchValidityMins = 5
        Dim strToken As String = objService.RegisterBatchService("GSBL_BATCH2", "GSBL_BATCHUSR")
        Assert.NotNull(ServiceHost.Row("select 1 from ins.batch_service_auth where txt_batch_id = 'GSBL_BATCH2' and dat_expiry_date between localtimestamp + interval '4 minutes' and localtimestamp + interval '5 minutes'"))
        ' The same token is then tried for GSBL_BATCH3, which it does not belong to.
        Assert.True(objService.Authenticate("GSBL_BATCH2", strToken, "NIGHTLY"), objService.AuthenticationError)
        ' Another batch's token is refused.
        Assert.False(objService.Authenticate("GSBL_BATCH3", strToken, "NIGHTLY"))
        ' An expired registration is refused and marked.
        ServiceHost.Exec("update ins.batch_service_auth set dat_expiry_date = localtimestamp - interval '1 minute' where txt_batch_id = :p0", "GSBL_BATCH2")
        Assert.False(objService.Authenticate("GSBL_BATCH2", strToken, "NIGHTLY"))
        Assert.StartsWith("Invalid User - Authentication Token Expired-", ServiceHost.Row("select remarks from ins.batch_service_auth where txt_batch_id = 'GSBL_BATCH2'")(0).ToString())
        ' Registering again renews the registration.
        Dim strRenewed As String = objService.RegisterBatchService("GSBL_BATCH2", "GSBL_BATCHUSR")
        Assert.True(objService.Authenticate("GSBL_BATCH2", strRenewed, "NIGHTLY"), objService.AuthenticationError)
    End Sub
End Class
