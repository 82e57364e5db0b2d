Imports Xunit

' GeneralService.InitiateTransaction takes the record lock (INS.PROC_CONCURRENCY_LOCK_INITIATE)
' for AUTO_UNLOCK_DURATION minutes (App.config).
Public Class RecordLockTests
    Implements IClassFixture(Of TestDatabase)

    <Fact>
    Public Sub ASecondCallerOnTheSameIdIsRefused()
        ' A fresh GUID makes the id new on every run, so no earlier lock is held. The first caller
        ' gets a positive number, a second caller on the same id gets -1, and another id is
        ' granted on its own.
        Dim strId As String = "PROPOSAL," & Guid.NewGuid().ToString("N")
        Dim strFirst As String = New GeneralService().InitiateTransaction(strId)
        Assert.True(CDec(strFirst) > 0, strFirst)
        Assert.Equal("-1", New GeneralService().InitiateTransaction(strId))
        Assert.True(CDec(New GeneralService().InitiateTransaction(strId & "2")) > 0)
    End Sub
End Class
