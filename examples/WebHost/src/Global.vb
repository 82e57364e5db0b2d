' The example host's application: puts into Application what the DbUtility members read there,
' the settings of Web.config, an OO4O session with its database pool and the WF3 runtime.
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
        ' The WF3 runtime and its scheduler, which GeneralService's approval escalation runs its workflows on.
        Application("WorkFlowRunTimeObject") = New System.Workflow.Runtime.WorkflowRuntime()
        Application("WorkFlowService") = New System.Workflow.Runtime.Hosting.ManualWorkflowSchedulerService()
    End Sub
End Class
