''' <summary>
''' The escalation workflow that a rule of CONFSYS.WORKFLOW_ESCALATION_RULES names
''' (TXT_WORKFLOW_NAME EscalationWorkflow): MessageUtility.EscalateApprovalAuthority creates it
''' with its argument getclsGetDataFromWeb and runs it; it gives the parent groups of the request's
''' group (getValue), by priority, in getGroupArray.
''' </summary>
Public Class EscalationWorkflow
    Public Property getclsGetDataFromWeb As clsGetDataFromWeb

    Public Sub Execute()
        Dim groups As New ArrayList()
        For Each row As System.Data.DataRow In New DbUtility.DataAccessClass(getclsGetDataFromWeb.getConObject).getEscalationParentDetail(getclsGetDataFromWeb.getValue).Rows
            groups.Add(row("PARENT_NAME").ToString())
        Next
        getclsGetDataFromWeb.getGroupArray = groups
    End Sub
End Class
