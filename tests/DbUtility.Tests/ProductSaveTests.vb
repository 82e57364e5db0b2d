Imports System.Globalization
Imports System.Threading
Imports DbUtility
Imports Xunit

' Product save and custom request through dbutil (the OracleClient forms) on the PostgreSQL
' stand-in.
Public Class ProductSaveTests
    Implements IClassFixture(Of TestDatabase)

    ' The reference a caller hands over (INS.REFERENCE_TYP's members that SaveProductNew reads).
    Public Class Reference
        ''' <summary>
        ''' SaveProductNew reads these three members from the reference.
        ''' </summary>
        Public REFERENCE_NUM As Decimal, REFERENCE_DATE As Date, CNFGTR_STATUS As String
    End Class

    <Fact>
    Public Sub ProductIsSavedUnderItsReferenceAndARequestIsRaised()
        Dim util As New dbutil()
        Dim objDb As New DataObjectClass()
        Dim msg As String = ""
        ' The reference number is the first item of a new reference from GetReference.
        Dim ref As New Reference With {.REFERENCE_NUM = CDec(util.GetReference()(0)), .REFERENCE_DATE = New Date(2026, 11, 25), .CNFGTR_STATUS = "PROPOSAL"}
        util.Prop_UserGroupName = "UW-GROUP"
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' The date strings are given day first, so en-GB is set for the saves. The culture is
        ' restored in Finally so later code on this thread keeps its own.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-GB")
        Try
            Assert.Equal(0, util.SaveProduct("P81", ref, msg, 0, objDb, 5, "W1", "USER8", 10, "600", "25/11/2026 10:00:00"))
            ref.CNFGTR_STATUS = "POLICY"
            ' The second save updates the same row. The status becomes POLICY and the modify id
            ' 601, while trans_date keeps the reference date.
            Assert.Equal(0, util.SaveProductNew("P81", ref, msg, 1, objDb, "", "W1", "USER8", 10, "601", "26/11/2026 09:00:00"))
            ' An empty product is refused with -1 and a message, and nothing is saved.
            Assert.Equal(-1, util.SaveProductNew("", ref, msg, 1, objDb))
            Assert.Equal("Reference number and product are required", msg)
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
        Dim row As DataRow = objDb.getSQLDataRow("select status, trans_date, txt_user_grp_name, num_modify_trans_id from ins.cnfgtr_d_all_transactions where trans_id = '" & ref.REFERENCE_NUM & "'")
        Assert.Equal(New Object() {"POLICY", New Date(2026, 11, 25), "UW-GROUP", 601D}, row.ItemArray)

        ' A request is raised for the reference with status R. Without a transaction number
        ' nothing is raised, and 0 is returned.
        Assert.Equal(1, util.GenerateRequest(ref.REFERENCE_NUM.ToString(), "25/11/2026", "10", "USER8", "UW-GROUP", "Motor", "Over limit", msg, objDb))
        Assert.Equal("R", objDb.getSQLDataRow("select request_status from ins.cnfgtr_request where trans_no = '" & ref.REFERENCE_NUM & "'")(0))
        Assert.Equal(0, util.GenerateRequest("", "25/11/2026", "10", "USER8", "UW-GROUP", "Motor", "", msg, objDb))
    End Sub
End Class
