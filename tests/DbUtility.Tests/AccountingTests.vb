Imports System.Globalization
Imports System.Threading
Imports DbUtility
Imports Xunit

' Accounting, premium and ledger calls through dbutil (the OracleClient forms) against the
' core system's stand-ins on the PostgreSQL stand-in.
Public Class AccountingTests
    Implements IClassFixture(Of TestDatabase)

    <Fact>
    Public Sub AccountingDataGoesToTheCoreSystemOnBothBranches()
        Dim util As New dbutil()
        Dim objDb As New DataObjectClass()
        Dim msg As String = ""
        ' The product's hosts read dates day first (dd/MM/yyyy).
        Dim culture As CultureInfo = Thread.CurrentThread.CurrentCulture
        ' The hosts read dates day first, so the date strings below parse only under en-GB. The
        ' Finally block puts back the thread's own culture even when an assertion fails, so other
        ' tests on this thread keep theirs.
        Thread.CurrentThread.CurrentCulture = New CultureInfo("en-GB")
        Try
            ' This call passes a payer customer id ("C1") among the trailing optional arguments
            ' and returns 1. It also shows that a value with a quote in it ("UW'1") does not stop
            ' the insert.
            Assert.Equal(1, util.InsertACData(9101, "08/10/2026", "P-1", "", 1, 11, "AO1", "C1", "A", 1000, 180, 10, 0, 50, "I1", "UW'1", msg, 0, "08/10/2026", 0, 500000, 0, objDb, 0, "C1", True, 0, "700", "08/10/2026 10:00:00", "NEWPOLICY", "P81"))
            ' With IsFinalizeTrans False the insert returns 1 even though no payer customer id is
            ' given.
            Assert.Equal(1, util.InsertACData(9101, "08/10/2026", "P-1", "", 1, 11, "AO1", "C1", "A", 1000, 180, 10, 0, 50, "I1", "UW1", msg, 0, "08/10/2026", 0, 500000, 0, objDb, IsFinalizeTrans:=False))
            ' The same call without the trailing arguments returns 0 and sets the payer message
            ' checked next. A payer id is therefore needed unless IsFinalizeTrans is False.
            Assert.Equal(0, util.InsertACData(9101, "08/10/2026", "P-1", "", 1, 11, "AO1", "C1", "A", 1000, 180, 10, 0, 50, "I1", "UW1", msg, 0, "08/10/2026", 0, 500000, 0, objDb))
            Assert.Equal("Payer Customer ID cannot be null", msg)
            ' The cancellation row takes the new reference, a factor of 0.5 and the reference it
            ' cancels together with that reference's date.
            Assert.Equal(1, util.InsertCancellationData(9101, "08/10/2026", 0.5, msg, objDb, 9100, "01/10/2026"))
            Assert.Equal(1, util.InsertCoverwiseLED(9101, "08/10/2026", msg, objDb))
            Assert.Equal(1, util.SectionWiseCoverLDApportionment("9101", "08/10/2026", "1", "700", "08/10/2026", msg, objDb))
            ' An empty reference number makes the apportionment return 0 and sets msg to the
            ' message checked next.
            Assert.Equal(0, util.SectionWiseCoverLDApportionment("", "08/10/2026", "1", "700", "08/10/2026", msg, objDb))
            Assert.Equal("Reference number is required", msg)
        Finally
            Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Sub
End Class
