' The host's part for GeneralServiceBL: configuration from App.config and log4net, then calls to
' GeneralService as a caller makes them: sign in (the connection comes from the password service),
' log one transaction, sign out.
Imports GeneralServiceBL

Module Program
    Sub Main(ByVal args() As String)
        log4net.Config.XmlConfigurator.Configure()
        Dim objService As New GeneralService()
        Dim strErr As String = ""
        Dim strTime As String = Now.ToString("dd/MM/yyyy HH:mm:ss")
        Dim strId As String = objService.GetTransactionID(strTime, "USER1", "PROPOSAL", strErr)
        Console.WriteLine("GetTransactionID(" & strTime & ", USER1, PROPOSAL) = " & strId & If(strErr <> "", " error: " & strErr, ""))

        ' A user of the database stand-in: the one named on the command line, else the first with a group.
        GeneralService.Initialize()
        Dim strUser As String = If(args.Length > 0, args(0), "")
        Dim strPassword As String = If(args.Length > 1, args(1), "")
        If String.IsNullOrEmpty(DbUtility.DataObjectClass.ConnectionString) Then
            Console.WriteLine("No connection string from the password service (is the web host up? scripts/web-start.sh)")
            Return
        End If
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
