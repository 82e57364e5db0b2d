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

        ' The host's connection to the database stand-in (example-data.sql holds the rows read here).
        DbUtility.DataObjectClass.ConnectionString = System.Configuration.ConfigurationManager.AppSettings("ConnectionString")
        Dim objRate As GeneralServiceResult = objService.ConvertCurrency(New Currency With {.CurrencySymbol = "INR"}, New Currency With {.CurrencySymbol = "USD"}, 1000, False)
        Console.WriteLine("ConvertCurrency(1000 INR -> USD) = " & objRate.CurrencyAmountConverted & " " & objRate.Currency.CurrencyName & If(objRate.ErrorText <> "", " error: " & objRate.ErrorText, ""))
        For Each objLOV As LOVDetails In If(objService.GetLOVDetailsForProduct("E140000"), New LOVDetails() {})
            Console.WriteLine("GetLOVDetailsForProduct(E140000): " & objLOV.LOVIndex & " fills " & objLOV.ServicePropertyName & " through " & objLOV.ServiceMethodName & ", search by " & String.Join(",", objLOV.SearchParameterNames))
        Next
    End Sub
End Module
