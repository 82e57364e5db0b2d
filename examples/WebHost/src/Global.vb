' The example host's application: puts into Application what the DbUtility members read there,
' the settings of Web.config and an OO4O session with its database pool.
Imports System.Configuration

Public Class [Global]
    Inherits System.Web.HttpApplication

    Protected Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        For Each key As String In New String() {"con", "remoteConnection", "isMultiLingualApplicable", "defaultLanguage"}
            Application(key) = ConfigurationManager.AppSettings(key)
        Next
        Dim objSession As New OracleInProcServer.OraSession()
        objSession.CreateDatabasePool(1, 10, 15, ConfigurationManager.AppSettings("OraDatabase"), ConfigurationManager.AppSettings("OraConnect"), 0)
        Application("OraSession") = objSession
    End Sub
End Class
