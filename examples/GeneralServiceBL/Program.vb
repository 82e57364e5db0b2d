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

        ' Mail and SMS go to the stand-ins of scripts/mail-sms-start.sh; the status rows go to the
        ' database stand-in (scripts/db-start.sh) as user ins.
        DbUtility.DataObjectClass.ConnectionString = "User ID=ins;Password=ins;Data Source=conf;max pool size=10"
        Console.WriteLine("SendMailFunc(customer@localhost) = " & objService.SendMailFunc("customer@localhost", "configurator@localhost", "Your quotation", "Your quotation is ready.", ""))
        Dim objSms As GeneralServiceResult = objService.SendSMS("9800000000", "Your quotation is ready.")
        Console.WriteLine("SendSMS(9800000000) = " & objSms.Result & objSms.ErrorText)
    End Sub
End Module
