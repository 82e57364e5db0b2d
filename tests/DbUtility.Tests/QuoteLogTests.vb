Imports System.Globalization
Imports System.Threading
Imports DbUtility
Imports Xunit

' Quote log and reference map through dbutil on the PostgreSQL stand-in.
Public Class QuoteLogTests
    Implements IClassFixture(Of TestDatabase)

    <Fact>
    Public Sub QuoteLogFollowsTheQuotationAndTheMapIsWritten()
        Dim util As New dbutil()
        Dim objDb As New DataObjectClass()
        Dim msg As String = ""
        ' Quotation Q9191 and new id 9192 are cleared first so the test can run again on a
        ' database that keeps earlier rows. The later check expects exactly one num_current row,
        ' and the map is read back by its ids.
        objDb.ExecuteSQL("delete from ins.cnfgtr_quote_log where txt_quotation_id = 'Q9191'")
        objDb.ExecuteSQL("delete from ins.cnfgtr_trans_map where txt_new_id = '9192'")
        ' The product's hosts read dates day first (dd/MM/yyyy).
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' The date strings such as 20/11/2026 are read in the thread culture. So en-GB is set only
        ' around the calls that take them, and the Finally block puts the old culture back even
        ' when an assert fails.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-GB")
        Try
            Assert.Equal(0, util.SaveQTLog("Q9191", "", "USER1", "NEW1", "", "20/11/2026", objDb, msg))
            ' Each save passes the previous status as the old status: NEW1 here, then APPROVAL4 in
            ' the update.
            Assert.Equal(0, util.SaveQTLog("Q9191", "", "USER1", "APPROVAL4", "NEW1", "21/11/2026", objDb, msg, "M"))
            Assert.Equal(0, util.UpdateQTLog("Q9191", "Q9000", "USER2", "RATE5", "APPROVAL4", "22/11/2026", objDb, msg, "M"))
            ' Updating a quotation that has no log returns -1 and sets msg instead of throwing.
            Assert.Equal(-1, util.UpdateQTLog("Q9199", "", "USER2", "RATE5", "", "22/11/2026", objDb, msg))
            Assert.Equal("No log for quotation Q9199", msg)
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
        Assert.Equal(0, util.EnableQTLog("Q9191", objDb, msg))
        Assert.Equal(0, util.Set_AssignQuoteUserStatus("Q9191", "USER3", objDb, msg))
        Dim rows As DataTable = objDb.getSQLDataTable("select txt_status, txt_old_status, txt_parent_quotation_id, dat_log_date, txt_user_id, txt_proposal_status from ins.cnfgtr_quote_log where txt_quotation_id = 'Q9191' and num_current = 1")
        Assert.Equal(1, rows.Rows.Count)
        ' ItemArray follows the select list. The expected values are RATE5 and APPROVAL4 from the
        ' update, parent Q9000, the date 22/11/2026 read day first, USER3 from
        ' Set_AssignQuoteUserStatus in place of USER2, and proposal status A.
        Assert.Equal(New Object() {"RATE5", "APPROVAL4", "Q9000", New Date(2026, 11, 22), "USER3", "A"}, rows.Rows(0).ItemArray)

        Assert.Equal(0, util.SaveTransMap("9192", "9100", "RENEW", objDb, msg, 1500))
        ' The renewal premium 1500 comes back from a numeric column as a Decimal, hence 1500D.
        Assert.Equal(1500D, objDb.getSQLDataRow("select num_renewal_premium from ins.cnfgtr_trans_map where txt_new_id = '9192' and txt_parent_id = '9100'")(0))
    End Sub
End Class
