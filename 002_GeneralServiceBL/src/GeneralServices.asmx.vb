' Runs a configurator workflow for one transaction and packs the outcome into serializable
' data-contract objects for a web service. SetWorkFlowStates is the main path: it copies a string
' dictionary into a workflow parameter object and hands it to the workflow engine. It then reads
' the resulting state, parses the HTML message into label/value pairs, loads link-ID and
' pending-approval rows, writes the workflow GUID back to the request table, and pulls any error
' text out of the query-string-like state. The engine and parameter fields are shared state on
' ConfWFHelper, and parameters must be assigned to the engine before it processes. The other
' Friend functions are independent database lookups, and the remaining classes are async
' completion arguments and plain data carriers.
Imports DbUtility
Imports System.Text.RegularExpressions
Imports System.Runtime.Serialization


<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class chkAuthenticatedADUserCompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    ''' <summary>
    ''' Return values of the completed asynchronous call; the single result sits at index 0.
    ''' </summary>
    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As Boolean
        Get
            ' AsyncCompletedEventArgs throws here if the call failed or was cancelled, so a
            ' Boolean is only returned after success.
            Me.RaiseExceptionIfNecessary()
            ' The first result element is cast to Boolean; any other shape of results array fails
            ' the cast.
            Return CType(Me.results(0), Boolean)
        End Get
    End Property
End Class

<System.CodeDom.Compiler.GeneratedCodeAttribute("wsdl", "2.0.50727.3038"),  _
 System.Diagnostics.DebuggerStepThroughAttribute(),  _
 System.ComponentModel.DesignerCategoryAttribute("code")>  _
Public Class DecryptPasswordForRICompletedEventArgs
    Inherits System.ComponentModel.AsyncCompletedEventArgs

    ''' <summary>
    ''' Return values of the completed asynchronous call; only index 0 is read.
    ''' </summary>
    Private results() As Object

    Friend Sub New(ByVal results() As Object, ByVal exception As System.Exception, ByVal cancelled As Boolean, ByVal userState As Object)
        MyBase.New(exception, cancelled, userState)
        Me.results = results
    End Sub

    '''<remarks/>
    Public ReadOnly Property Result() As String
        Get
            ' Throws if the call failed or was cancelled, so a caller never sees a half-finished
            ' result.
            Me.RaiseExceptionIfNecessary()
            Return CType(Me.results(0), String)
        End Get
    End Property
End Class


''' <summary>
''' Serves both as the data contract returned to clients and as the host of the workflow operations;
''' only the DataMember properties are serialized, so the engine and parameter fields stay
''' server-side.
''' </summary>
<Serializable(), DataContract()> _
Public Class ConfWFHelper

    ''' <summary>
    ''' Created on first use by SetWorkFlowStates or InitiateWorkFlow and then reused for later
    ''' calls on the same instance.
    ''' </summary>
    Private objCVWFBL As ConfiguratorWorkFlowBL.ConfiguratorWorkFlow
    ''' <summary>
    ''' Replaced with a new object at the start of each SetWorkFlowStates or InitiateWorkFlow call,
    ''' so values never carry over between calls.
    ''' </summary>
    Private objCVWFBLParams As ConfiguratorWorkFlowBL.ConfiguratorWorkFlowParameters

    Private strCVWFStateAction As String = ""
    Private strCVWFSystemID As String = ""
    Private strCVWFErrorMsg As String = ""
    Private strCVWFMsgHtml As String = ""
    Private blnCVWFTransRolledback As Boolean
    Private blnCVBaseTransRBFailed As Boolean

    ''' <summary>
    ''' These arrays stay Nothing until filled, so consumers must handle Nothing rather than expect
    ''' an empty array.
    ''' </summary>
    Private arrCVclsMessageItem As clsMessageItem() = Nothing
    Private arrCVclsLinkIdDtls As clsLinkIdDtls() = Nothing
    Private arrCVclsApprovalMsg As clsApprovalMsg() = Nothing

    ''' <summary>
    ''' Despite the Get prefix, this is an ordinary read/write property holding the link-ID rows.
    ''' </summary>
    <DataMember()> _
    Public Property GetLinkIDData() As clsLinkIdDtls()
        Get
            Return Me.arrCVclsLinkIdDtls
        End Get
        Set(ByVal value As clsLinkIdDtls())
            Me.arrCVclsLinkIdDtls = value
        End Set
    End Property
    <DataMember()> _
        Public Property GetApprovalMsg() As clsApprovalMsg()
        Get
            Return Me.arrCVclsApprovalMsg
        End Get
        Set(ByVal value As clsApprovalMsg())
            Me.arrCVclsApprovalMsg = value
        End Set
    End Property

    <DataMember()> _
    Public Property WFMessageList() As clsMessageItem()
        Get
            Return Me.arrCVclsMessageItem
        End Get
        Set(ByVal value As clsMessageItem())
            Me.arrCVclsMessageItem = value
        End Set
    End Property

    <DataMember()> _
    Public Property WFMessageHtml() As String
        Get
            Return Me.strCVWFMsgHtml
        End Get
        Set(ByVal value As String)
            Me.strCVWFMsgHtml = value
        End Set
    End Property

    <DataMember()> _
    Public Property WFStateAction() As String
        Get
            Return Me.strCVWFStateAction
        End Get
        Set(ByVal value As String)
            Me.strCVWFStateAction = value
        End Set
    End Property

    <DataMember()> _
    Public Property WFSystemID() As String
        Get
            Return Me.strCVWFSystemID
        End Get
        Set(ByVal value As String)
            Me.strCVWFSystemID = value
        End Set
    End Property

    <DataMember()> _
    Public Property WFErrorMsg() As String
        Get
            Return Me.strCVWFErrorMsg
        End Get
        Set(ByVal value As String)
            Me.strCVWFErrorMsg = value
        End Set
    End Property

    <DataMember()> _
    Public Property WFTransRolledback() As Boolean
        Get
            Return Me.blnCVWFTransRolledback
        End Get
        Set(ByVal value As Boolean)
            Me.blnCVWFTransRolledback = value
        End Set
    End Property

    <DataMember()> _
    Public Property BaseTransRBFailed() As Boolean
        Get
            Return Me.blnCVBaseTransRBFailed
        End Get
        Set(ByVal value As Boolean)
            Me.blnCVBaseTransRBFailed = value
        End Set
    End Property

    '---------------------------------------------------------
    ' Purpose: This function Sets the WorkFlow States
    '---------------------------------------------------------

    Friend Function SetWorkFlowStates(ByVal strLVTransactionNo As String, ByVal dicLVWFParams As Dictionary(Of String, String)) As GeneralServiceResult

        ' Always returned; on failure only ErrorText is set, and ConfWFHelper stays Nothing if the
        ' failure happens before the helper is attached.
        Dim objLVGSR As New GeneralServiceResult
        Dim objLVGSRLinkID As GeneralServiceResult
        Dim objLVConfWFHelper As ConfWFHelper

        Try

            ' A fresh parameter object per call keeps optional values from an earlier call from
            ' leaking into this one.
            objCVWFBLParams = New ConfiguratorWorkFlowBL.ConfiguratorWorkFlowParameters

            ' These keys are required; a missing one makes the Dictionary indexer throw
            ' KeyNotFoundException, which the Catch below turns into ErrorText.
            objCVWFBLParams.WorkFlowName = dicLVWFParams("WORKFLOW_NAME")
            objCVWFBLParams.GUIDWorkFlow = dicLVWFParams("GUID_WORKFLOW")
            objCVWFBLParams.LOBName = dicLVWFParams("LOB")
            objCVWFBLParams.WorkFlowProcessName = dicLVWFParams("PROCESS_NAME")
            objCVWFBLParams.UserRole = dicLVWFParams("UserRole")
            objCVWFBLParams.AppUserID = dicLVWFParams("AppUserID")
            objCVWFBLParams.AppSessionID = dicLVWFParams("AppSessionID")
            objCVWFBLParams.SystemMailSender = dicLVWFParams("SystemMailSender")
            ' CBool accepts strings such as "True", "False" or numeric text; anything else throws
            ' InvalidCastException and ends in the Catch.
            objCVWFBLParams.SessionIsNothing = CBool(dicLVWFParams("SessionIsNothing"))
            objCVWFBLParams.CurrentState = dicLVWFParams("CURRENT_STATE")
            ' LINK_ID always comes from the transaction number; a LINK_ID key in the dictionary is
            ' in the skip list below and cannot override it.
            objCVWFBLParams.ParamItem("LINK_ID") = strLVTransactionNo
            objCVWFBLParams.ParamItem("PAGE_ACTION") = dicLVWFParams("PAGE_ACTION")

            ' The optional keys are copied only when present, so absent ones keep the parameter
            ' object's defaults.
            If dicLVWFParams.ContainsKey("OTHER_STATE_INFO") Then
                objCVWFBLParams.OtherStateInfo = dicLVWFParams("OTHER_STATE_INFO")
            End If

            If dicLVWFParams.ContainsKey("ErrorLogCheck") Then
                objCVWFBLParams.ErrorLogCheck = dicLVWFParams("ErrorLogCheck")
            End If

            If dicLVWFParams.ContainsKey("AssemblyVersionCheck") Then
                objCVWFBLParams.AssemblyVersionCheck = dicLVWFParams("AssemblyVersionCheck")
            End If

            If dicLVWFParams.ContainsKey("UPDATE_LINK_ID") Then
                objCVWFBLParams.ParamItem("UPDATE_LINK_ID") = dicLVWFParams("UPDATE_LINK_ID")
            End If

            If dicLVWFParams.ContainsKey("WORKFLOW_MSG") Then
                objCVWFBLParams.WorkFlowMessage = dicLVWFParams("WORKFLOW_MSG")
            End If

            ' Keys that are already mapped, or deliberately not forwarded; SLPageName and
            ' ConfiguratorUrl are excluded without being mapped anywhere.
            Dim strTemp() As String = "WORKFLOW_NAME,GUID_WORKFLOW,LOB,PROCESS_NAME,UserRole,AppUserID,AppSessionID,SystemMailSender,SessionIsNothing,CURRENT_STATE,PAGE_ACTION,OTHER_STATE_INFO,ErrorLogCheck,AssemblyVersionCheck,UPDATE_LINK_ID,WORKFLOW_MSG,SLPageName,ConfiguratorUrl,LINK_ID".Split(","c)

            For Each keyvalue As KeyValuePair(Of String, String) In dicLVWFParams
                ' Every other entry goes through as a generic ParamItem; the match is exact and
                ' case-sensitive, so a key spelled "lob" would be forwarded rather than skipped.
                If Not strTemp.Contains(keyvalue.Key) Then
                    objCVWFBLParams.ParamItem(keyvalue.Key) = keyvalue.Value
                End If
            Next

            ' Special case for a new proposal created after a non-nil endorsement completes; both
            ' keys must exist and hold exactly these values.
            If dicLVWFParams.ContainsKey("OTHER_STATE_INFO") AndAlso dicLVWFParams.ContainsKey("CURRENT_STATE") Then
                If (Not IsNothing(dicLVWFParams("CURRENT_STATE"))) AndAlso _
                    (Not IsNothing(dicLVWFParams("OTHER_STATE_INFO"))) AndAlso _
                    (dicLVWFParams("CURRENT_STATE") = "CREATE_NEWPROPOSAL") AndAlso _
                    (dicLVWFParams("OTHER_STATE_INFO") = "NOTNILENDORSEMENT_COMPLETED") Then

                    Dim dr As DataRow
                    Dim objDBL As New DataObjectClass
                    ' Single quotes in the transaction number are doubled so the value embeds as
                    ' one SQL string literal.
                    Dim strLVQuery As String = "SELECT NUM_TRANSFER_FEE FROM INS.GEN_PROP_INFORMATION_TAB WHERE NUM_REFERENCE_NUMBER='" & Replace(strLVTransactionNo, "'", "''") & "'"

                    dr = objDBL.getSQLDataRow(strLVQuery)
                    If Not IsNothing(dr) Then
                        ' Convert.ToInt32 throws on a DBNull fee, which ends in the Catch and
                        ' aborts the whole call with an error.
                        Dim intLVRepeatNilEndOrigAmount As Integer = Convert.ToInt32(dr(0))

                        ' A positive fee, for example 500, turns the action into REPEAT; zero or a
                        ' negative fee leaves the supplied PAGE_ACTION and OTHER_STATE_INFO
                        ' unchanged.
                        If intLVRepeatNilEndOrigAmount > 0 Then
                            objCVWFBLParams.ParamItem("PAGE_ACTION") = "REPEAT"
                            objCVWFBLParams.OtherStateInfo = "NOTNILENDORSEMENT_REPEAT"
                        End If

                    End If

                    objDBL = Nothing

                End If
            End If

            ' Lazily created and kept, so a second call on the same helper reuses the engine
            ' instance.
            If IsNothing(objCVWFBL) Then
                objCVWFBL = New ConfiguratorWorkFlowBL.ConfiguratorWorkFlow()
            End If

            ' The result goes into a separate helper instance, so the properties of Me are not
            ' changed by this call.
            objLVConfWFHelper = New ConfWFHelper()
            '---------------------------------------------------------
            'This code creates the object of ConfiguratorWorkFlow
            '---------------------------------------------------------
            objCVWFBL.WorkFlowParameters = objCVWFBLParams

            ' Must run after WorkFlowParameters is assigned, because the engine processes the
            ' parameter object given to it.
            objLVConfWFHelper.WFStateAction = Me.GetWorkFlowStates()

            ' These values are read from the same parameter object after the engine ran, so they
            ' pick up whatever it set during processing.
            objLVConfWFHelper.WFSystemID = objCVWFBLParams.GUIDWorkFlow
            objLVConfWFHelper.WFErrorMsg = objCVWFBLParams.ErrorMessage
            objLVConfWFHelper.WFMessageHtml = objCVWFBLParams.WorkFlowMessage
            ' Returns Nothing unless the message is a well-formed table, so WFMessageList can be
            ' Nothing while WFMessageHtml holds text.
            objLVConfWFHelper.WFMessageList = Me.GenerateWFMessageList(objCVWFBLParams.WorkFlowMessage)
            objLVConfWFHelper.WFTransRolledback = objCVWFBLParams.WFTransRolledback
            objLVConfWFHelper.BaseTransRBFailed = objCVWFBLParams.BaseTransRBFailed

            ' Only the link-ID and approval arrays are taken from this lookup; its blank state and
            ' ID are ignored.
            objLVGSRLinkID = Me.GetWorkFlow_LinkIDAppMsg(objCVWFBLParams.GUIDWorkFlow)
            objLVConfWFHelper.GetLinkIDData = objLVGSRLinkID.ConfWFHelper.GetLinkIDData
            objLVConfWFHelper.GetApprovalMsg = objLVGSRLinkID.ConfWFHelper.GetApprovalMsg

            objLVGSR.ConfWFHelper = objLVConfWFHelper

            'Update WORKFLOW_APPR_GUID in CNFGTR_REQUEST
            Me.UpdateWorkFlowId(strLVTransactionNo)

            ' The state is query-string-like text. Checks run in priority order: Error=, then the
            ' assembly version flag, then a non-empty ERROR_MESSAGE. An empty state, as returned
            ' while an approval is pending, sets no error.
            If Not IsNothing(objLVConfWFHelper.WFStateAction) Then

                If objLVConfWFHelper.WFStateAction.Contains("Error=") Then
                    objLVGSR.ErrorText = Me.GetQueryStringItem(objLVConfWFHelper.WFStateAction, "Error")
                ElseIf objLVConfWFHelper.WFStateAction.Contains("ASSEMBLYVERSIONCHECK=1") Or _
                    objLVConfWFHelper.WFStateAction.Contains("ASSEMBLYVERSIONCHECK=2") Then
                    ' A version check value of 1 matches the branch but sets no error; only 2
                    ' reports a mismatch.
                    If Me.GetQueryStringItem(objLVConfWFHelper.WFStateAction, "ASSEMBLYVERSIONCHECK") = "2" Then
                        objLVGSR.ErrorText = "Assembly Version Mismatch"
                    End If
                ElseIf objLVConfWFHelper.WFStateAction.Contains("ERROR_MESSAGE=") And Not objLVConfWFHelper.WFStateAction.Contains("ERROR_MESSAGE=&") Then
                    objLVGSR.ErrorText = Me.GetQueryStringItem(objLVConfWFHelper.WFStateAction, "ERROR_MESSAGE")
                End If

            End If


        Catch objLVException As Exception

            ' Any exception in the steps above, including missing dictionary keys and database
            ' failures, is reported only through ErrorText.
            objLVGSR.ErrorText = objLVException.Message

        End Try

        Return objLVGSR

    End Function

    '----------------------------------------------------------------------
    ' Purpose: This function will call the ProcessWorkFlowRequest method 
    ' of the ConfiguratorWorkFlowDesign DLL. 
    '----------------------------------------------------------------------

    Private Function GetWorkFlowStates() As String

        Dim WorkFstate As String
        ' The request is processed first even when an approval turns out to be pending; in that
        ' case the state it returned is discarded.
        WorkFstate = objCVWFBL.ProcessWorkFlowRequest()
        '--------------------------------------------------------------------------------------------------------------------------
        'If an approval is pending, no state is returned.
        '--------------------------------------------------------------------------------------------------------------------------
        If objCVWFBL.cfIsApprovalPending(objCVWFBLParams.GUIDWorkFlow, DataObjectClass.ConnectionString) Then
            Return ""
        End If

        Return WorkFstate

    End Function

    '-----------------------------------------------------------------------
    ' Purpose: This function will be used to GEt the Approval Messages
    '-----------------------------------------------------------------------
    Friend Function GetWorkFlow_LinkIDAppMsg(ByVal strLVWorkFlowID As String) As GeneralServiceResult

        Dim objConfWFHelper As ConfWFHelper
        Dim objGSR As GeneralServiceResult

        Dim objLinkIDData As DataTable

        Dim objLinkIDDtls As clsLinkIdDtls = Nothing
        Dim arrLinkIDDtls() As clsLinkIdDtls
        Dim intIndex As Integer = 0

        Dim objAppMsgDtls As clsApprovalMsg = Nothing
        Dim arrAppMsgDtls() As clsApprovalMsg
        Dim intIndexAppMsg As Integer = 0

        ' One data access object serves both lookups in this method.
        Dim objDAL As New DataAccessClass

        objConfWFHelper = New ConfWFHelper


        '---------------------------------------------------------
        ' In the following code the LinkID and LinkIDName are 
        ' captured in a DATATABLE, which is then looped to capture the 
        ' values 
        '---------------------------------------------------------

        objLinkIDData = objDAL.cfGetLinkIDDataTable(strLVWorkFlowID)

        ' With no rows, GetLinkIDData stays Nothing rather than an empty array.
        If Not IsNothing(objLinkIDData) AndAlso objLinkIDData.Rows.Count > 0 Then

            ' The array is sized to the row count and filled in row order through intIndex.
            ReDim arrLinkIDDtls(objLinkIDData.Rows.Count - 1)

            For Each objDR As DataRow In objLinkIDData.Rows

                objLinkIDDtls = New clsLinkIdDtls
                ' Column 0 holds the name and column 1 the ID; a DBNull cell fails the implicit
                ' String conversion, and there is no Try here, so the exception reaches the
                ' caller.
                objLinkIDDtls.LinkIDName = objDR(0)
                objLinkIDDtls.LinkID = objDR(1)

                arrLinkIDDtls(intIndex) = objLinkIDDtls

                intIndex += 1

            Next

            objConfWFHelper.GetLinkIDData = arrLinkIDDtls


        End If

        '---------------------------------------------------------
        ' End code To get LinkIDName
        '---------------------------------------------------------
        Dim objDT_Msg As DataTable

        objDT_Msg = objDAL.cfApprovalPendingDetails(strLVWorkFlowID)

        If Not IsNothing(objDT_Msg) AndAlso objDT_Msg.Rows.Count > 0 Then

            ReDim arrAppMsgDtls(objDT_Msg.Rows.Count - 1)

            For Each objDRAppMsg As DataRow In objDT_Msg.Rows

                objAppMsgDtls = New clsApprovalMsg
                ' The column order here is the reverse of the link-ID table: remarks first, then
                ' group.
                objAppMsgDtls.Remarks = objDRAppMsg(0)
                objAppMsgDtls.Group = objDRAppMsg(1)

                arrAppMsgDtls(intIndexAppMsg) = objAppMsgDtls

                intIndexAppMsg += 1

            Next

            objConfWFHelper.GetApprovalMsg = arrAppMsgDtls

        End If

        ' State and system ID are blanked because this helper only carries the two arrays back to
        ' the caller.
        objConfWFHelper.WFStateAction = ""
        objConfWFHelper.WFSystemID = ""


        objGSR = New GeneralServiceResult
        objGSR.ConfWFHelper = objConfWFHelper

        Return objGSR

    End Function

    '------------------------------------------------------------------------
    ' Purpose: This function GEts the message from HTMl and create labels and
    '           values in the Message Array
    '------------------------------------------------------------------------
    Friend Function GenerateWFMessageList(ByVal WFMessageHtml As String) As clsMessageItem()

        ' Stays Nothing unless at least one table cell is matched.
        Dim arrclsMessageItem As clsMessageItem()

        '----------------------------------------------------------------------
        ' Perform the HTML message validation.
        ' The Begining of the Message has to start with <Table and end with </Table>
        ' The HTML must have <Td>(Label)</Td><TD>(Value)</td> structure.
        ' If any of these criterion fails then don't generate the message HTML.
        '-----------------------------------------------------------------------
        If Not IsNothing(WFMessageHtml) _
            AndAlso WFMessageHtml.Trim <> "" _
            AndAlso (WFMessageHtml.ToLower.StartsWith("<table") And WFMessageHtml.ToLower.EndsWith("</table>")) Then

            Try

                ' Matches one td cell whose text contains no '<', case-insensitively; cells with
                ' nested tags other than bold are not matched.
                Dim regMessage As Regex = New Regex("<td>\s*[^<]+\s*</td>", RegexOptions.IgnoreCase)
                ' Only the Td> and TD> spellings are lowered, so that the literal "<td>" and
                ' "</td>" Replace calls below can strip the tags.
                WFMessageHtml = WFMessageHtml.Replace("Td>", "td>").Replace("TD>", "td>")
                WFMessageHtml = WFMessageHtml.Replace("<B>", "<b>").Replace("</B>", "</b>")
                ' Bold tags are removed so that bold cell text still fits the [^<]+ pattern.
                WFMessageHtml = WFMessageHtml.Replace("<b>", "").Replace("</b>", "")

                Dim matchRegexExpression As Match = regMessage.Match(WFMessageHtml)
                Dim WFMessageValues As New ArrayList

                Do While matchRegexExpression.Success
                    ' Only the tags are removed; whitespace inside the cell is kept.
                    WFMessageValues.Add(matchRegexExpression.Value.ToString.Replace("<td>", "").Replace("</td>", ""))
                    matchRegexExpression = matchRegexExpression.NextMatch
                Loop

                If WFMessageValues.Count > 0 Then

                    ' Cells are read as all labels first, then all values. Example: 6 cells give 3
                    ' rows, and row 1 takes cell 0 as its label and cell 3 as its value. With an
                    ' odd count, the last cell is dropped.
                    Dim intRows As Integer = WFMessageValues.Count \ 2

                    ' With a single matched cell, intRows is 0 and ReDim with an upper bound of -1
                    ' yields an empty array, which is returned.
                    ReDim arrclsMessageItem(intRows - 1)
                    Dim objMessageItem As clsMessageItem

                    For intCurrentRow As Integer = 1 To intRows

                        objMessageItem = New clsMessageItem()
                        objMessageItem.ItemLabel = CStr(WFMessageValues.Item(intCurrentRow - 1))
                        objMessageItem.ItemValue = CStr(WFMessageValues.Item((intCurrentRow + intRows) - 1))

                        arrclsMessageItem(intCurrentRow - 1) = objMessageItem

                    Next

                    GenerateWFMessageList = arrclsMessageItem

                    Exit Function

                End If

            Catch objException As Exception

                'Not Handled

                GenerateWFMessageList = Nothing

                ' Any parsing exception yields Nothing, the same as invalid input.
                Exit Function

            End Try

        End If

        ' Reached when the text is not a table or no cell matched.
        Return Nothing

    End Function

    '--------------------------------------------------------------------------------
    ' Initializes the workflow
    '--------------------------------------------------------------------------------
    Friend Function InitiateWorkFlow(ByVal dicLVWFParams As Dictionary(Of String, String)) As String

        Dim objConfWFHelper As New ConfWFHelper
        Dim strLVWorkflowData As String = ""

        ' Only four keys are read; a missing one throws KeyNotFoundException to the caller, since
        ' this method has no Try.
        objCVWFBLParams = New ConfiguratorWorkFlowBL.ConfiguratorWorkFlowParameters

        objCVWFBLParams.WorkFlowName = dicLVWFParams("WORKFLOW_NAME")
        objCVWFBLParams.AppUserID = dicLVWFParams("AppUserID")
        objCVWFBLParams.LOBName = dicLVWFParams("LOB")
        objCVWFBLParams.WorkFlowProcessName = dicLVWFParams("PROCESS_NAME")
        If IsNothing(objCVWFBL) Then
            objCVWFBL = New ConfiguratorWorkFlowBL.ConfiguratorWorkFlow()
        End If


        'It initializes the workflow and sets the first state
        objCVWFBL.WorkFlowParameters = objCVWFBLParams
        ' Assigning the parameters first is required; the engine starts the workflow and returns
        ' its first state.
        strLVWorkflowData = objCVWFBL.ProcessWorkFlowRequest()


        'Will send the guid and the latest state to the client for continuing further in the event
        strLVWorkflowData = objCVWFBLParams.GUIDWorkFlow & "**" & strLVWorkflowData

        Return strLVWorkflowData

    End Function

    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Friend Function GetProposalStatus(ByVal strLVProposalNum As String) As String
        Dim strLVResult As String = ""
        Dim objLVDAL As New DataAccessClass()
        Try
            ' The data access object's ErrorMessage is checked right after construction; callers
            ' detect failures by the "Error: " prefix.
            If objLVDAL.ErrorMessage = "" Then
                strLVResult = objLVDAL.cfGetProposalStatus(strLVProposalNum)
                Return strLVResult
            Else
                Return "Error: " & objLVDAL.ErrorMessage
            End If
        Catch objex As Exception
            Return "Error: " & objex.Message
        End Try
    End Function

    '---------------------------------------------------------------
    'Function Description - For WorkFlow possible Outgoing States
    '---------------------------------------------------------------
    Friend Function GetWorkFlowPossibleStates(ByVal strLVWorkFlowName As String, ByVal strLVWFSystemID As String, ByVal strLVWorkFlowStates As String) As String
        Dim objLVDAL As DataAccessClass
        Dim strLVDelimChar As String
        Dim strLVArrLVPossibleNotTakenStates() As String
        Dim strLVPossibleNotTakenState As String
        Dim strLVNewOutGoingStates As String
        Dim strLVFilteredStates As String
        ' If the system ID or the state list is Nothing, the input is returned unchanged without
        ' any database check.
        If Not IsNothing(strLVWFSystemID) And Not IsNothing(strLVWorkFlowStates) Then
            Try
                strLVDelimChar = ":"
                ' Leading and trailing colons are stripped. Example: ":A:B:" becomes "A:B".
                strLVWorkFlowStates = strLVWorkFlowStates.Trim(CChar(strLVDelimChar))
                objLVDAL = New DataAccessClass
                ' States are colon-separated; each one not yet complete is kept. Example: "A:B:C"
                ' with B complete builds ":A:C", which is trimmed to "A:C".
                If strLVWorkFlowStates.Contains(strLVDelimChar) Then
                    strLVNewOutGoingStates = ""
                    strLVArrLVPossibleNotTakenStates = strLVWorkFlowStates.Split(CChar(strLVDelimChar))

                    For Each strLVPossibleNotTakenState In strLVArrLVPossibleNotTakenStates

                        ' Empty segments, as in "A::B", are skipped.
                        If Not strLVPossibleNotTakenState = "" Then
                            If Not objLVDAL.cfCompleteState(strLVWorkFlowName, strLVWFSystemID, strLVPossibleNotTakenState) Then
                                strLVNewOutGoingStates = strLVNewOutGoingStates & strLVDelimChar & strLVPossibleNotTakenState
                            End If
                        End If
                    Next
                    strLVFilteredStates = strLVNewOutGoingStates.Trim(CChar(strLVDelimChar))
                    Return strLVFilteredStates
                Else
                    ' A single state yields "" when already complete, otherwise the state itself.
                    If objLVDAL.cfCompleteState(strLVWorkFlowName, strLVWFSystemID, strLVWorkFlowStates) Then
                        Return ""
                    End If
                    Return strLVWorkFlowStates
                End If
            Catch objLVex As Exception
                ' On any exception the trimmed input is returned, as if no state were complete.
                Return strLVWorkFlowStates
            End Try
        Else
            Return strLVWorkFlowStates
        End If
    End Function

    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    Friend Function GetWorkFlowModeOfOpeartion(ByVal strLVGroupID As String, ByVal strLVProductIndex As String) As String
        Dim objLVDAL As New DataAccessClass()
        Dim drLVResult As DataTable

        Dim strLVResult As String = ""
        Try
            If objLVDAL.ErrorMessage = "" Then
                drLVResult = objLVDAL.cfGetWorkFlowModeOfOperation(strLVGroupID, strLVProductIndex)
                If Not IsNothing(drLVResult) AndAlso drLVResult.Rows.Count > 0 Then
                    Dim i As Integer
                    ' Non-empty values are joined with a leading comma. Example: rows X and Y give
                    ' ",X,Y", and no rows give "".
                    For i = 0 To drLVResult.Rows.Count - 1
                        If Not IsNothing(drLVResult.Rows(i)(0).ToString()) And drLVResult.Rows(i)(0).ToString() <> "" Then
                            strLVResult = strLVResult & "," & drLVResult.Rows(i)(0).ToString()
                        End If
                    Next
                End If
                Return strLVResult
            Else
                Return "Error: " & objLVDAL.ErrorMessage

            End If
        Catch objex As Exception
            Return "Error: " & objex.Message
        End Try
    End Function

    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '---------------------------------------------------------------------------------------------- 
    'Gets the Value of the Item from the supplied QueryString
    'or QueryStringURL
    '----------------------------------------------------------------------------------------------

    Private Function GetQueryStringItem(ByVal QueryStringURL As String, ByVal QueryStringItem As String) As String

        Try

            ' Only the text after the first '?' is searched, so input without '?' returns "".
            If Not IsNothing(QueryStringURL) AndAlso QueryStringURL.Contains("?") Then

                Dim strTemp As String = QueryStringURL.Split("?"c)(1)

                For Each strDTL As String In strTemp.Split("&"c)
                    ' Segments are scanned in order; the first whose lowercased text contains the
                    ' key followed by '=' wins, and its value is what remains after removing the
                    ' key and '=' as passed in.
                    If strDTL.ToLower.Contains(QueryStringItem.ToLower & "=") Then
                        GetQueryStringItem = strDTL.Replace(QueryStringItem & "=", "")
                        Exit Function
                    End If
                Next

            End If

            Return ""

        Catch objException As Exception

            ' Any failure yields "", the same as a missing item.
            Return ""

        End Try

    End Function

    '+++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++++

    Private Sub UpdateWorkFlowId(ByVal ProposalNo As String)
        Dim objDal As New DataObjectClass
        Dim dr As DataRow
        Dim WorkFlowGuid As String
        ' Looks up the workflow GUID mapped to this proposal's link ID.
        Dim strQuery As String = "select TXT_WORKFLOW_GUID from WORKFLOW_LINKID_MAPPING where TXT_LINK_ID='" & Replace(ProposalNo, "'", "''") & "'"
        Try
            dr = objDal.getSQLDataRow(strQuery)
            If dr IsNot Nothing Then
                ' A DBNull GUID is stored as an empty string.
                WorkFlowGuid = CStr(IIf(IsDBNull(dr(0)), "", dr(0)))
            End If
            strQuery = " update CNFGTR_REQUEST set TXT_WORKFLOW_APPR_GUID='" & Replace(WorkFlowGuid, "'", "''") & "' where TRANS_NO='" & Replace(ProposalNo, "'", "''") & "'"
            ' The update runs in its own transaction; a non-empty ErrorMessage after execution
            ' rolls it back.
            objDal.BeginTransaction()
            objDal.ExecuteSQL(strQuery)
            If objDal.ErrorMessage <> "" Then
                objDal.RollBackTransaction()
                Exit Sub
            Else
                objDal.CommitTransaction()
            End If
        Catch ex As Exception

        End Try
    End Sub

End Class

''' <summary>
''' Name and ID pair filled from the link-ID table by GetWorkFlow_LinkIDAppMsg; both default to "".
''' </summary>
<Serializable(), DataContract()> _
Public Class clsLinkIdDtls
    Private strCVLinkIDName As String = ""
    Private strCVLinkID As String = ""

    <DataMember()> _
    Public Property LinkIDName() As String
        Get
            Return Me.strCVLinkIDName
        End Get
        Set(ByVal value As String)
            Me.strCVLinkIDName = value
        End Set
    End Property

    <DataMember()> _
    Public Property LinkID() As String
        Get
            Return Me.strCVLinkID
        End Get
        Set(ByVal value As String)
            Me.strCVLinkID = value
        End Set
    End Property
End Class

''' <summary>
''' Group and remarks of one pending approval, filled by GetWorkFlow_LinkIDAppMsg.
''' </summary>
<Serializable(), DataContract()> _
Public Class clsApprovalMsg

    Private strCVGroup As String = ""
    Private strCVRemarks As String = ""

    <DataMember()> _
    Public Property Group() As String
        Get
            Return Me.strCVGroup
        End Get
        Set(ByVal value As String)
            Me.strCVGroup = value
        End Set
    End Property
    <DataMember()> _
    Public Property Remarks() As String
        Get
            Return Me.strCVRemarks
        End Get
        Set(ByVal value As String)
            Me.strCVRemarks = value
        End Set
    End Property

End Class

''' <summary>
''' One label/value pair parsed from a workflow HTML table by GenerateWFMessageList.
''' </summary>
<Serializable(), DataContract()> _
Public Class clsMessageItem

    Private strCVItemLabel As String = ""
    Private strCVItemValue As String = ""

    <DataMember()> _
    Public Property ItemLabel() As String
        Get
            Return Me.strCVItemLabel
        End Get
        Set(ByVal value As String)
            Me.strCVItemLabel = value
        End Set
    End Property

    <DataMember()> _
    Public Property ItemValue() As String
        Get
            Return Me.strCVItemValue
        End Get
        Set(ByVal value As String)
            Me.strCVItemValue = value
        End Set
    End Property

End Class


''' <summary>
''' Plain currency data contract; unlike the other carriers, its fields default to Nothing rather
''' than "".
''' </summary>
<Serializable(), DataContract()> _
Public Class Currency
    Private strCVCurrSym As String
    Private strCVCurrName As String
    Private strCVCurrDispSym As String
    <DataMember()> _
    Public Property CurrencySymbol() As String
        Get
            Return Me.strCVCurrSym
        End Get
        Set(ByVal value As String)
            Me.strCVCurrSym = value
        End Set
    End Property
    <DataMember()> _
    Public Property CurrencyName() As String
        Get
            Return Me.strCVCurrName
        End Get
        Set(ByVal value As String)
            Me.strCVCurrName = value
        End Set
    End Property
    <DataMember()> _
    Public Property CurrencyDisplaySymbol() As String
        Get
            Return Me.strCVCurrDispSym
        End Get
        Set(ByVal value As String)
            Me.strCVCurrDispSym = value
        End Set
    End Property
End Class
