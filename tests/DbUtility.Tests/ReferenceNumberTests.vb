Imports DbUtility
Imports Xunit

' Reference and policy numbers through dbutil on the PostgreSQL stand-in.
Public Class ReferenceNumberTests
    Implements IClassFixture(Of TestDatabase)

    <Fact>
    Public Sub EachKindOfNumberCountsUp()
        Dim util As New dbutil()
        ' Item 0 of the returned ArrayList is the number and item 1 is its date. The second
        ' number, taken with a product, must be higher than the first one, taken without.
        Dim first As ArrayList = util.GetReference()
        Dim second As ArrayList = util.GetReference("PRD1")
        Assert.True(CDec(second(0)) > CDec(first(0)))
        Assert.Equal(Date.Today, CDate(first(1)))
        ' Each pair holds two successive calls of one kind, and only the order within a pair is
        ' checked.
        For Each pair As ArrayList() In New ArrayList()() {
            New ArrayList() {util.GetReferenceForQuatation("PRD1"), util.GetReferenceForQuatation("PRD1")},
            New ArrayList() {util.GetReferenceForDeclaration("PRD1"), util.GetReferenceForDeclaration("PRD1")},
            New ArrayList() {util.GetReferenceForRenewal("PRD1"), util.GetReferenceForRenewal("PRD1")}}
            Assert.True(CDec(pair(1)(0)) > CDec(pair(0)(0)))
        Next
    End Sub

    <Fact>
    Public Sub ControlNumberMovesPastAGivenReference()
        Dim util As New dbutil()
        ' Adding 1000 puts the given value ahead of the current reference. For example, 5000 gives
        ' 6000, and after the call returns 1 the next reference must be above 6000.
        Dim given As Decimal = CDec(util.GetReference()(0)) + 1000
        Assert.Equal(1, util.CNFGTR_ctrl_num_SEQ_updation(given.ToString(), New DataObjectClass()))
        Assert.True(CDec(util.GetReference()(0)) > given)
    End Sub

    <Fact>
    Public Sub GenerateNumbersRecordsTheNumberForTheReference()
        Dim util As New dbutil()
        Dim msg As String = ""
        Dim ref As String = util.GetReference()(0)
        ' The reference date goes in as a dd/MM/yyyy string. The number 7001 is stored against the
        ' reference under id POLICY_NO and is read back as a Decimal.
        Assert.Equal(1, util.GenerateNumbers(ref, Date.Today.ToString("dd/MM/yyyy"), "7001", "POLICY_NO", msg, New DataObjectClass()))
        Dim row As DataRow = New DataObjectClass().getSQLDataRow("select num_number from ins.cnfgtr_ref_numbers where num_reference_number = " & ref & " and txt_num_id = 'POLICY_NO'")
        Assert.Equal(7001D, row(0))
        ' With an empty number id the call returns 0 and leaves a message instead of throwing.
        Assert.Equal(0, util.GenerateNumbers(ref, Date.Today.ToString("dd/MM/yyyy"), "7001", "", msg, New DataObjectClass()))
        Assert.NotEqual("", msg)
    End Sub

    <Fact>
    Public Sub DatabaseDateIsToday()
        ' The product's hosts read dates day first (dd/MM/yyyy).
        Dim culture As Globalization.CultureInfo = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("en-GB")
        Try
            ' GetDBSystemDate is shared and is compared with the local date. en-GB is set because
            ' the value is read day first.
            Assert.Equal(Date.Today, dbutil.GetDBSystemDate())
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub
End Class
