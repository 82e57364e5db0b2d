' The host's part for GeneralServiceBL: configuration from App.config and log4net, then a call to
' GeneralService as a caller makes it.
Imports GeneralServiceBL

Module Program
    Sub Main()
        log4net.Config.XmlConfigurator.Configure()
        Dim objService As New GeneralService()
        Dim strErr As String = ""
        Dim strTime As String = Now.ToString("dd/MM/yyyy HH:mm:ss")
        Dim strId As String = objService.GetTransactionID(strTime, "USER1", "PROPOSAL", strErr)
        Console.WriteLine("GetTransactionID(" & strTime & ", USER1, PROPOSAL) = " & strId & If(strErr <> "", " error: " & strErr, ""))
    End Sub
End Module
