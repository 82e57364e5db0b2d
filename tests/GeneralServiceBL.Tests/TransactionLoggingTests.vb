Imports log4net.Appender
Imports log4net.Repository.Hierarchy
Imports Xunit

' Transaction logging and tracking: LogTransaction (the instance Sub and the six Shared
' overloads), TransactionID, TrackMethodCallParams, TrackMethodException, TrackMethodCallError.
Public Class TransactionLoggingTests
    Implements IClassFixture(Of ServiceHost)

    ''' <summary>
    ''' Reads the log4net root appender named Memory and joins the rendered messages of its events
    ''' with line feeds. Events from earlier calls are included, so callers only check that a text
    ''' is present.
    ''' </summary>
    Private Shared Function LoggedText() As String
        Dim objMemory As MemoryAppender = CType(CType(log4net.LogManager.GetRepository(), Hierarchy).Root.GetAppender("Memory"), MemoryAppender)
        Return String.Join(vbLf, objMemory.GetEvents().Select(Function(e) e.RenderedMessage))
    End Function

    <Fact>
    Public Sub LogTransactionWritesItsRowUnderTheSignInsSession()
        Dim objService As New GeneralService() With {.ActualConnString = TestDatabase.ConnString}
        ' Signing in first gives the logged row this sign-in's session id.
        Dim strToken As String = ServiceHost.SignIn(objService, "LOGGING")
#Disable Warning BC40000
        ' BC40000 is the obsolete-member warning, suppressed around the instance LogTransaction.
        ' With "False" as the fifth argument the call stack is stored.
        objService.LogTransaction("LOGGING", "LegacyCall", "GSBL_TEST", strToken, "False", TestDatabase.ConnString, "the call stack", "Refused<#>by rule")
        ' MethodException keeps only the text before "<#>" and appends the audit id, which is
        ' empty here, so "Refused" becomes "Refused. Audit Log Transaction ID - .".
        Assert.Equal("Refused. Audit Log Transaction ID - .", objService.MethodException)
        Dim rowLog As DataRow = ServiceHost.Row("select servicecontext, servicemethod, servicetokenid, servicelogdtls, num_session_id, logtype, custommessage from ins.service_transaction_log where servicetranlogid = :p0", objService.TransactionID)
        ' TransactionID names the row just written. That row stores the custom message whole,
        ' "<#>" included, with log type Error.
        Assert.Equal({"LOGGING", "LegacyCall", strToken, "the call stack", objService.AuthenticationSessionID, "Error", "Refused<#>by rule"}, rowLog.ItemArray.Select(Function(v) v.ToString()))
        Assert.Contains("Method Name : LegacyCall", LoggedText())
        ' Skipped tracking keeps no call stack.
        objService.LogTransaction("LOGGING", "LegacyCall", "GSBL_TEST", strToken, "True", TestDatabase.ConnString, "the call stack", "")
#Enable Warning BC40000
        ' TransactionID now names the second row, whose servicelogdtls is NULL.
        Assert.True(IsDBNull(ServiceHost.Row("select servicelogdtls from ins.service_transaction_log where servicetranlogid = :p0", objService.TransactionID)(0)))
    End Sub

    <Fact>
    Public Sub SharedOverloadsLogWhatTheyAreGivenAtTheirLevel()
        ' The token "no-token" belongs to no sign-in, so every row gets num_session_id -1.
        Dim objContext As New Context("LOGGING", "GSBL_TEST", "no-token", "SharedCall")
        Dim objHash As New Hashtable From {{"PolicyNo", "P1"}}
        Dim results() As LogTransactionResult = {
            GeneralService.LogTransaction(objContext, "77", "Msg1", "M1", LogType.Info),
            GeneralService.LogTransaction(objContext, "77", "Msg2", "M2", objHash, LogType.Warning),
            GeneralService.LogTransaction(objContext, "77", "Msg3", "M3", objHash, "detail 3", LogType.Debug),
            GeneralService.LogTransaction(objContext, "77", "Msg4", "M4", "detail 4", LogType.Fatal),
            GeneralService.LogTransaction(objContext, "77", "Msg5", "M5", New InvalidOperationException("failure 5")),
            GeneralService.LogTransaction(objContext, "77", "Msg6", "M6", objHash, New InvalidOperationException("failure 6"))}
        ' For each call this gives the stored log type (LogType.Warning is stored as Warn), the
        ' hashtable as key:value, and a text that servicelogdtls must contain, which for the last
        ' two is the exception message.
        Dim expected(,) As String = {{"Info", "", ""}, {"Warn", "PolicyNo:P1", ""}, {"Debug", "PolicyNo:P1", "detail 3"},
                                     {"Fatal", "", "detail 4"}, {"Error", "", "failure 5"}, {"Error", "PolicyNo:P1", "failure 6"}}
        For i As Integer = 0 To 5
            Assert.True(results(i).HasLogged)
            ' ErrorText is the custom message followed by the audit id; for example, Msg3 gives
            ' "Msg3. Audit Log Transaction ID - 77.".
            Assert.Equal("Msg" & (i + 1) & ". Audit Log Transaction ID - 77.", results(i).ErrorText)
            Dim rowLog As DataRow = ServiceHost.Row("select messageid, auditlogtransactionid, logtype, hashlog, servicelogdtls, num_session_id from ins.service_transaction_log where servicetranlogid = :p0", results(i).TransactionID)
            Assert.Equal({"M" & (i + 1), "77", expected(i, 0), expected(i, 1)}, rowLog.ItemArray.Take(4).Select(Function(v) v.ToString()))
            ' An empty expected detail passes for any stored value.
            Assert.Contains(expected(i, 2), rowLog("servicelogdtls").ToString())
            Assert.Equal(-1D, rowLog("num_session_id"))
        Next
        Assert.Contains("Custom Message :Msg6", LoggedText())
    End Sub

    <Fact>
    Public Sub TrackingFormatsTheCallAndItsFailure()
        Dim objService As New GeneralService()
        ' Parameters are joined by " / ", with Nothing written as Nothing and an empty string
        ' written as Blank.
        Assert.Equal("CALL : Quote > PARAM (P1 / Nothing / Blank)", objService.TrackMethodCallParams("Quote", "P1", Nothing, ""))
        Dim strExcep As String = ""
        Dim strTrack As String = objService.TrackMethodException("Quote", New InvalidOperationException("no rate"), strExcep)
        Assert.StartsWith("EXCP : ", strTrack)
        Assert.Contains("no rate", strTrack)
        ' The text left in the third argument equals MethodException, and TrackMethodCallError
        ' also puts its message there.
        Assert.Equal(strExcep, objService.MethodException)
        Dim strError As String = objService.TrackMethodCallError("Quote", "rating", "no tariff")
        Assert.StartsWith("ERR  : ", strError)
        Assert.Contains("no tariff", strError)
        Assert.Contains("no tariff", objService.MethodException)
    End Sub
End Class
