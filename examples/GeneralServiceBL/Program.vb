' The host's part for GeneralServiceBL: configuration from App.config and log4net, then calls to
' GeneralService as a caller makes them (the connection comes from the password service): a
' workflow begun and moved on, a currency conversion and a LOV lookup, one mail and one SMS, then
' sign in, log one transaction, sign out.
Imports GeneralServiceBL

Module Program
    Sub Main(ByVal args() As String)
        log4net.Config.XmlConfigurator.Configure()
        Dim objService As New GeneralService()
        Dim strErr As String = ""
        Dim strTime As String = Now.ToString("dd/MM/yyyy HH:mm:ss")
        Dim strId As String = objService.GetTransactionID(strTime, "USER1", "PROPOSAL", strErr)
        Console.WriteLine("GetTransactionID(" & strTime & ", USER1, PROPOSAL) = " & strId & If(strErr <> "", " error: " & strErr, ""))

        ' The connection to the database stand-in, as the host makes it: from the password service.
        GeneralService.Initialize()
        Dim strUser As String = If(args.Length > 0, args(0), "")
        Dim strPassword As String = If(args.Length > 1, args(1), "")
        If String.IsNullOrEmpty(DbUtility.DataObjectClass.ConnectionString) Then
            Console.WriteLine("No connection string from the password service (is the web host up? scripts/web-start.sh)")
            Return
        End If

        ' Workflow: the WF_DEMO definition loaded as data, then a transaction begun and moved
        ' one state on.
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

        ' A user of the database stand-in: the one named on the command line, else the first with a group.
        If strUser = "" Then
            Dim oRow As DataRow = New DbUtility.DataObjectClass().getSQLDataRow("SELECT u.userid, cnfgtr_decoder(u.upassword) FROM cnfgtr_user_mstr u WHERE u.userid IN (SELECT userid FROM cnfgtr_grp_user) ORDER BY u.userid")
            If IsNothing(oRow) Then
                Console.WriteLine("No user with a group in cnfgtr_user_mstr/cnfgtr_grp_user: add one (README).")
                Return
            End If
            strUser = oRow(0).ToString
            strPassword = oRow(1).ToString
        End If

        objService.ConfigConnString = "conf"
        Dim blnOk As Boolean = objService.Authenticate(strUser, strPassword, "EXAMPLE")
        Dim strToken As String = objService.AuthenticationToken
        Console.WriteLine("Authenticate(" & strUser & ", EXAMPLE) = " & blnOk & ", token " & strToken & ", session " & objService.AuthenticationSessionID & If(blnOk, "", ", error: " & objService.AuthenticationError))
        If Not blnOk Then Return

        Dim objResult As LogTransactionResult = GeneralService.LogTransaction(New Context("EXAMPLE", strUser, strToken, "ExampleMain"), "", "Example transaction", "EX1", "logged by the example", LogType.Info)
        Console.WriteLine("LogTransaction: logged " & objResult.HasLogged & ", service transaction log id " & objResult.TransactionID)

        objService.LogOutUser(strUser, "EXAMPLE", strToken)
        Dim objCheck As New Hashtable From {{"UserId", strUser}, {"TokenId", strToken}, {"Method", "ExampleMain"}}
        Console.WriteLine("LogOutUser: token still valid = " & objService.IsAuthenticated(objCheck))
    End Sub
End Module
