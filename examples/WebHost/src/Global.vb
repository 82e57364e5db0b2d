' The example host's application: puts into Application what the DbUtility members read there.
Imports System.Configuration

Public Class [Global]
    Inherits System.Web.HttpApplication

    Protected Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        For Each key As String In New String() {"con", "remoteConnection", "isMultiLingualApplicable", "defaultLanguage"}
            Application(key) = ConfigurationManager.AppSettings(key)
        Next
    End Sub
End Class
