Imports DbUtility
Imports Xunit

Public Class RecipientLookupTests
    ''' <summary>
    ''' Each test instance constructs TestDatabase itself, since this class declares no fixture, so
    ''' the database with testdb.sql is up before the lookups run.
    ''' </summary>
    Private ReadOnly db As New TestDatabase()

    ''' <summary>
    ''' Gives a column's values as sorted strings, so the assertions do not depend on row order.
    ''' </summary>
    Private Shared Function Col(ByVal table As DataTable, ByVal name As String) As String()
        Return table.Rows.Cast(Of DataRow)().Select(Function(r) r(name).ToString()).OrderBy(Function(v) v).ToArray()
    End Function

    <Fact>
    Public Sub LookupsFindGroupsUsersAndProposalRecipients()
        Dim dac As New DataAccessClass()
        Assert.Equal({"asha@insurer.test", "ravi@broker.test"}, Col(dac.cfGetNotificationMailAddress("MS10_APPROVER"), "TXT_EMAIL"))
        ' Two groups give three rows, one more than the first group's two addresses alone.
        Assert.Equal(3, dac.cfGetNotificationMailAddress("MS10_APPROVER,MS10_CHECKER").Rows.Count)
        ' The sending group is taken out of the recipient groups.
        Assert.Equal({"Asha", "Ravi"}, Col(dac.cfGetNotificationMailAddress("MS10_CHECKER", "MS10_CHECKER,MS10_APPROVER"), "USERNAME"))
        Assert.Equal({"9811100001", "9811100002"}, Col(dac.cfGetNotificationMobileNumber("MS10_APPROVER"), "TXT_MOBILE"))
        ' The first argument is the sending group and is removed from the list in the second, so
        ' only the checker group's number remains.
        Assert.Equal({"9811100003"}, Col(dac.cfGetNotificationMobileNumber("MS10_APPROVER", "MS10_APPROVER,MS10_CHECKER"), "TXT_MOBILE"))
        Assert.Equal({"mina@insurer.test"}, Col(dac.cfGetUserMailID("MS10_U3"), "TXT_EMAIL"))
        Assert.Equal({"cust@client.test"}, Col(dac.cfGetCustomerEmail("910001"), "TXT_EMAIL"))
        Assert.Equal({"ravi@broker.test"}, Col(dac.cfGetDealEmail("910001"), "TXT_EMAIL"))

        ' Notifications per workflow state: one row per recipient group, flags read back.
        Dim guid As String = System.Guid.NewGuid().ToString()
        Dim msg As String = ""
        ' Returns the number of rows it inserted and sets msg. The email and SMS flags are then
        ' read back per recipient row.
        Assert.Equal(1, dac.cfInsertMailSend(guid, "9101", "MS10_CHECKER", "MS10_CHECKER,MS10_APPROVER", "LOB", "P1", "PENDING", "Approve", msg))
        Assert.Equal("Notification Mail successfully sent", msg)
        Assert.Equal({"1"}, Col(dac.cfGetEmailNotification(guid, "9101"), "NUM_EMAIL_SEND"))
        Assert.Equal({"0"}, Col(dac.cfGetSMSNotification(guid, "9101"), "NUM_SMS_SEND"))
        ' After the SMS insert there are two rows and both read 1, so the row the mail insert left
        ' at 0 now reads 1 as well.
        Assert.Equal(1, dac.cfInsertSMSSend(guid, "9101", "MS10_CHECKER", "MS10_CHECKER,MS10_APPROVER", "LOB", "P1", "PENDING", "Approve", msg))
        Assert.Equal({"1", "1"}, Col(dac.cfGetSMSNotification(guid, "9101"), "NUM_SMS_SEND"))
        ' A further insert for the same guid and id adds rows rather than replacing them: 1 + 2
        ' gives 3.
        Assert.Equal(2, dac.cfInsertMailSend(guid, "9101", "MS10_CHECKER", "MS10_APPROVER", "LOB", "P1", "PENDING", "Approve", msg))
        Assert.Equal(3, dac.cfGetEmailNotification(guid, "9101").Rows.Count)
    End Sub
End Class
