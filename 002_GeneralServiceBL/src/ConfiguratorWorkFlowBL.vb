Imports DbUtility

Namespace Global.ConfiguratorWorkFlowBL
    ''' <summary>The product's workflow engine over DataAccessClass.</summary>
    Public Class ConfiguratorWorkFlow
        Public Property WorkFlowParameters As ConfiguratorWorkFlowParameters

        Public Function ProcessWorkFlowRequest() As String
            Throw New NotImplementedException("ConfiguratorWorkFlow.ProcessWorkFlowRequest: its behaviour comes with the workflow issue.")
        End Function

        Public Function cfIsApprovalPending(ByVal strWorkFlowGUID As String, ByVal strConnString As String) As Boolean
            Return New DataAccessClass(strConnString).cfIsApprovalPending(strWorkFlowGUID)
        End Function
    End Class

    ''' <summary>A workflow request and what the engine hands back (message, errors, rollback flags).</summary>
    Public Class ConfiguratorWorkFlowParameters
        Private objCVParamItems As New Hashtable

        Public Property WorkFlowName As String
        Public Property GUIDWorkFlow As String
        Public Property LOBName As String
        Public Property WorkFlowProcessName As String
        Public Property UserRole As String
        Public Property AppUserID As String
        Public Property AppSessionID As String
        Public Property SystemMailSender As String
        Public Property SessionIsNothing As Boolean
        Public Property CurrentState As String
        Public Property OtherStateInfo As String
        Public Property ErrorLogCheck As String
        Public Property AssemblyVersionCheck As String
        Public Property WorkFlowMessage As String
        Public Property ErrorMessage As String
        Public Property WFTransRolledback As Boolean
        Public Property BaseTransRBFailed As Boolean

        ''' <summary>Any other request item by name; Nothing when not set.</summary>
        Public Property ParamItem(ByVal strKey As String) As String
            Get
                Return CStr(objCVParamItems(strKey))
            End Get
            Set(ByVal value As String)
                objCVParamItems(strKey) = value
            End Set
        End Property
    End Class
End Namespace
