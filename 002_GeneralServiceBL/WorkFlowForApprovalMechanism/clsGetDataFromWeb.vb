''' <summary>
''' The data an escalation workflow gets from its caller (MessageUtility.EscalateApprovalAuthority):
''' the request's group, dates and connection string; the workflow returns the groups to escalate
''' to in getGroupArray.
''' </summary>
Public Class clsGetDataFromWeb
    Public Property getValue As String
    Public Property Escalate_Date As String
    Public Property Escalate_DayBeforeEscalation As String
    Public Property Escalate_DayToSendMailBeforeEscalation As String
    Public Property Escalate_RequestID As String
    Public Property Escalate_RequestIDGenDate As String
    Public Property getConObject As String
    Public Property getGroupArray As ArrayList
End Class
