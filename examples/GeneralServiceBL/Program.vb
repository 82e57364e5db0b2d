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

        ' G10 workflow: the host's connection, the WF_DEMO definition loaded as data, then a
        ' transaction begun and moved one state on.
        DbUtility.DataObjectClass.ConnectionString = System.Configuration.ConfigurationManager.AppSettings("con")
        Dim objDO As New DbUtility.DataObjectClass()
        For Each strLine As String In IO.File.ReadAllLines(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "workflow-definition.sql"))
            If strLine.Trim() <> "" AndAlso Not strLine.StartsWith("--") Then objDO.ExecuteSQL(strLine.TrimEnd(";"c))
            If objDO.ErrorMessage <> "" Then Console.WriteLine("workflow-definition.sql: " & objDO.ErrorMessage)
        Next
        Dim strStart As String = objService.InitiateWorkFlow(New Dictionary(Of String, String) From {
            {"WORKFLOW_NAME", "WF_DEMO"}, {"AppUserID", "WF_USER"}, {"LOB", "MOTOR"}, {"PROCESS_NAME", "NEWPOLICY"}})
        Console.WriteLine("InitiateWorkFlow(WF_DEMO) = " & strStart)
        Dim strGUID As String = strStart.Split("*"c)(0)
        Dim objWF As GeneralServiceResult = objService.SetWorkFlowStates("P-" & strGUID, New Dictionary(Of String, String) From {
            {"WORKFLOW_NAME", "WF_DEMO"}, {"GUID_WORKFLOW", strGUID}, {"LOB", "MOTOR"}, {"PROCESS_NAME", "NEWPOLICY"},
            {"UserRole", "WF_GROUP"}, {"AppUserID", "WF_USER"}, {"AppSessionID", "1"}, {"SystemMailSender", "configurator@localhost"},
            {"SessionIsNothing", "False"}, {"CURRENT_STATE", "WFD_PROPOSAL"}, {"PAGE_ACTION", "NEXT"}})
        Console.WriteLine("SetWorkFlowStates(P-" & strGUID & ", WFD_PROPOSAL, NEXT) = " & If(objWF.ConfWFHelper Is Nothing, "", objWF.ConfWFHelper.WFStateAction) & If(objWF.ErrorText <> "", " error: " & objWF.ErrorText, ""))

        ' Currency and LOV lookups on the rows of example-data.sql.
        Dim objRate As GeneralServiceResult = objService.ConvertCurrency(New Currency With {.CurrencySymbol = "INR"}, New Currency With {.CurrencySymbol = "USD"}, 1000, False)
        Console.WriteLine("ConvertCurrency(1000 INR -> USD) = " & objRate.CurrencyAmountConverted & " " & objRate.Currency.CurrencyName & If(objRate.ErrorText <> "", " error: " & objRate.ErrorText, ""))
        For Each objLOV As LOVDetails In If(objService.GetLOVDetailsForProduct("E140000"), New LOVDetails() {})
            Console.WriteLine("GetLOVDetailsForProduct(E140000): " & objLOV.LOVIndex & " fills " & objLOV.ServicePropertyName & " through " & objLOV.ServiceMethodName & ", search by " & String.Join(",", objLOV.SearchParameterNames))
        Next

        ' Mail and SMS go to the stand-ins of scripts/mail-sms-start.sh; the status rows go to the
        ' database stand-in (scripts/db-start.sh) as user ins.
        Console.WriteLine("SendMailFunc(customer@localhost) = " & objService.SendMailFunc("customer@localhost", "configurator@localhost", "Your quotation", "Your quotation is ready.", ""))
        Dim objSms As GeneralServiceResult = objService.SendSMS("9800000000", "Your quotation is ready.")
        Console.WriteLine("SendSMS(9800000000) = " & objSms.Result & objSms.ErrorText)
    End Sub
End Module
