' The host's part for DbUtility: the connection (App.config's "con", outside a web request read from
' DataObjectClass.ConnectionString) and log4net, then a reference number from dbutil and one query.
Imports System.Configuration
Imports DbUtility

Module Program
    Sub Main()
        log4net.Config.XmlConfigurator.Configure()
        DataObjectClass.ConnectionString = ConfigurationManager.AppSettings("con")
        Dim objRef As ArrayList = New dbutil().GetReference()
        If IsNothing(objRef) Then
            Console.WriteLine("GetReference() gave no reference number")
        Else
            Console.WriteLine("GetReference() = " & objRef(0) & " dated " & objRef(1))
        End If
        Dim objRow As DataRow = New DataObjectClass().getSQLDataRow("SELECT TO_CHAR(SYSDATE, 'DD/MM/YYYY HH24:MI:SS') AS NOW FROM DUAL")
        Console.WriteLine("SELECT ... FROM DUAL: " & If(IsNothing(objRow), "no row", objRow("NOW")))
    End Sub
End Module
