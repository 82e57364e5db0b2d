' Builds, parses and shows structured error messages for web pages, and logs them. The builder
' functions append fragments to a text: within a fragment, fields are separated by "<*>", each key
' is joined to its value by "<~>", and "<#>" ends the fragment. csSetParamValuesForMessage splits
' that text and looks each fragment up through csDisplayMessage in a message table cached under
' the key "Message". It accumulates formatted and unformatted results in instance fields.
' cfDisplayServerSideMessage runs that parse, returns a message-page URL carrying the results, and
' records the raw text through csExceptionLogging, which reads the mode, URL and user from the
' session. Results build up across calls on one instance, while ExceptionFlag is shared by all
' instances.
Imports System.Web
Imports System.Web.Caching

Public Class clsConfExHandlingBL

    ''' <summary>
    ''' Holds every row of gen_message_structure as loaded by csGetMessageDetailsFromDataBase; this
    ''' same table object is what gets inserted into the application cache.
    ''' </summary>
    Private objdtErrorDetails As System.Data.DataTable
    ''' <summary>
    ''' Receives "Message :" plus the exception text from the catch blocks of the loading and
    ''' caching helpers; no member of the class returns it.
    ''' </summary>
    Private strErrorMessage As String = ""
    ''' <summary>
    ''' Comma-separated MSGID values gathered from the current fragment and passed to
    ''' csDisplayMessage as an IN list; cleared after each fragment is looked up.
    ''' </summary>
    Private strCVMessageID As String = ""
    ''' <summary>
    ''' Product code from the PRODCODE field. It is not cleared between fragments, so the last
    ''' PRODCODE value seen stays here; if it is non-empty, it prefixes the error header at the end
    ''' of parsing.
    ''' </summary>
    Private strCVProductCode As String = ""
    Private strCVDataType As String = ""
    Private strCVPageName As String = ""
    Private strCVExType As String = ""
    ''' <summary>
    ''' Text of the Error fields in the current fragment, concatenated without a separator; cleared
    ''' after each fragment.
    ''' </summary>
    Public strCVErrorMsg As String = ""
    ''' <summary>
    ''' ErrMsgID values of the current fragment joined with ":"; they appear in message headings and
    ''' are cleared after each fragment.
    ''' </summary>
    Public strCVMsgID As String = ""
    ''' <summary>
    ''' DefVal values, comma separated, that fill the "[@%]" placeholders. This field is not cleared
    ''' per fragment, so a later fragment without DefVal reuses the previous values.
    ''' </summary>
    Private strCVDefVal As String = ""
    ''' <summary>
    ''' Set when a fragment has no recognized fields or no exception type, or when the whole text
    ''' has no "&lt;#&gt;". It adds ConfHybridMsg=Y to the message URL, and nothing in this class
    ''' sets it back to False.
    ''' </summary>
    Private boolCVIsCustomMessage As Boolean = False
    ''' <summary>
    ''' Shared, so one value serves every instance in the process; it is reached through the
    ''' instance property ExceptionFlag.
    ''' </summary>
    Public Shared boolCVExceptionFlag As Boolean
    Private boolCVSealErrMsg As Boolean
    ''' <summary>
    ''' Formatted message built from all fragments, with {Color}, {EndColor} and {NewLine} tokens.
    ''' It is appended to on every parse and never cleared, so reusing an instance adds to the
    ''' earlier text.
    ''' </summary>
    Private strCVErrorMessage As String = ""
    ''' <summary>
    ''' Plain-text counterpart of strCVErrorMessage, with entries of the form "heading:ids, body"
    ''' separated by spaces.
    ''' </summary>
    Private strCVUnFormattedErrorMessage As String = ""
    Private strCVTechErrorMessage As String = ""
    ''' <summary>
    ''' Header shown with the message: the form name, optionally "-ErrorID", and possibly a leading
    ''' "productcode-".
    ''' </summary>
    Private strCVErrorMessageHeader As String = ""
    Private strCVInternalErrorMessage As String = ""
    Private strCVNavigateURL As String = ""
    Private strCVmodeOfOperation As String = ""
    Private strCVAppUserID As String = ""
    ''' <summary>
    ''' Reference value that getReferenceValue reads back as "0" when it is blank.
    ''' </summary>
    Private strCVhdnRefValue As String = ""
    ''' <summary>
    ''' Alert value taken from column 2 of the last matched message row and sent to the message
    ''' page.
    ''' </summary>
    Private strcvAlert As String = ""
    ''' <summary>
    ''' Severity value taken from column 3 of the last matched message row and sent to the message
    ''' page.
    ''' </summary>
    Private strCVSeverityLevel As String = ""

#Region "PROPERTIES"

    '-----------------------------------------------------------------------------------------------------
    'Property      : ErrorMessage
    'Purpose       : To Get the final message 
    'Date Written  : 10-Jun-2008 
    'Date Modified :16-Aug-2008
    '-----------------------------------------------------------------------------------------------------
    Public Property ErrorMessage() As String
        Get
            ' Set by csSetParamValuesForMessage to the accumulated formatted text, or to the raw
            ' input when that input has no "<#>".
            Return strCVErrorMessage
        End Get
        Set(ByVal value As String)
            strCVErrorMessage = value
        End Set
    End Property

    '-----------------------------------------------------------------------------------------------------
    'Property      : UnFormattedErrorMessage
    'Purpose       : To Get the final unformatted message  
    'Date Written  : 25-Jun-2008 
    'Date Modified :16-Aug-2008
    '-----------------------------------------------------------------------------------------------------
    Public Property UnFormattedErrorMessage() As String
        Get
            ' After a parse, holds the free text collected from fragments, a newline, and then the
            ' per-fragment "heading:ids, body" entries.
            Return strCVUnFormattedErrorMessage
        End Get
        Set(ByVal value As String)
            strCVUnFormattedErrorMessage = value
        End Set
    End Property
    '-----------------------------------------------------------------------------------------------------
    'Property      : TechErrorMessage
    'Purpose       : To Get the technical message 
    'Date Written  : 10-Jun-2008
    'Date Modified :
    '-----------------------------------------------------------------------------------------------------
    Public Property TechErrorMessage() As String
        Get
            ' Receives the Error field text of a fragment only when that fragment also carried an
            ' EXTYPE value.
            Return strCVTechErrorMessage
        End Get
        Set(ByVal value As String)
            strCVTechErrorMessage = value
        End Set
    End Property

    '-----------------------------------------------------------------------------------------------------
    'Property      : ErrorMessageHeader
    'Purpose       : 
    'Date Written  : 16-Aug-2008 
    'Date Modified :16-Aug-2008
    '-----------------------------------------------------------------------------------------------------
    Public Property ErrorMessageHeader() As String
        Get
            ' Written by cfDisplayServerSideMessage; csSetParamValuesForMessage may prefix it with
            ' the product code, as in "101-frmProposal-E12".
            Return strCVErrorMessageHeader
        End Get
        Set(ByVal value As String)
            strCVErrorMessageHeader = value
        End Set
    End Property

    '-----------------------------------------------------------------------------------------------------
    'Property      : InternalErrorMessage
    'Origin        : For calling routine should not display since these error is internal logically checked message
    'Date Written  : 18-Aug-2008 
    'Date Modified :18-Aug-2008
    '-----------------------------------------------------------------------------------------------------
    Public Property InternalErrorMessage() As String
        Get
            Return strCVInternalErrorMessage
        End Get
        Set(ByVal value As String)
            strCVInternalErrorMessage = value
        End Set
    End Property

#Region "ExceptionProperty"
    '-----------------------------------------------------------------------------------------------------
    'Property      : SealErrMsg
    'Purpose       : To Get the property value
    'Date Written  : 4-Jul-2008
    'Date Modified :
    '-----------------------------------------------------------------------------------------------------
    Public Property SealErrMsg() As Boolean
        Get
            Return boolCVSealErrMsg
        End Get
        Set(ByVal value As Boolean)
            boolCVSealErrMsg = value
        End Set
    End Property

    '-----------------------------------------------------------------------------------------------------
    'Property      : ExceptionFlag
    'Purpose       : To Get the property value
    'Date Written  : 4-Jul-2008
    'Date Modified :
    '-----------------------------------------------------------------------------------------------------
    Public Property ExceptionFlag() As Boolean
        Get
            ' Reads and writes the Shared field, so setting it through one instance changes what
            ' every other instance returns.
            Return boolCVExceptionFlag
        End Get
        Set(ByVal value As Boolean)
            boolCVExceptionFlag = value
        End Set
    End Property
#End Region

    '-----------------------------------------------------------------------------------------------------
    'Property      : NavigateURL
    'Purpose       : While calling sp this will be added as out parameter 
    'Date Written  : 4-Jul-2008
    'Date Modified :
    '-----------------------------------------------------------------------------------------------------
    Public Property NavigateURL() As String
        Get
            ' While a session exists, the getter returns Session("URL") or "", overwriting any
            ' value given to the setter. HttpContext.Current must not be Nothing, because its
            ' Session is read directly.
            If IsNothing(System.Web.HttpContext.Current.Session) = False Then
                If IsNothing(System.Web.HttpContext.Current.Session("URL")) = False Then
                    strCVNavigateURL = System.Web.HttpContext.Current.Session("URL")
                Else
                    strCVNavigateURL = ""
                End If
            Else
                strCVNavigateURL = ""
            End If
            Return strCVNavigateURL
        End Get
        Set(ByVal value As String)
            strCVNavigateURL = value
        End Set
    End Property

    '-----------------------------------------------------------------------------------------------------
    'Property      : ModeofOperation
    'Purpose       : To Get the property value to fecth the transaction and to differenctiate the information like Proposal Module, finalize, 
    'Date Written  : 4-Jul-2008
    'Date Modified :
    '-----------------------------------------------------------------------------------------------------

    Public Property ModeofOperation() As String

        Get
            ' Like NavigateURL, this returns Session("ModeOfOperation") or "" and overwrites any
            ' value set earlier; csExceptionLogging maps these codes to display names.
            If IsNothing(System.Web.HttpContext.Current.Session) = False Then
                If IsNothing(System.Web.HttpContext.Current.Session("ModeOfOperation")) = False Then
                    strCVmodeOfOperation = System.Web.HttpContext.Current.Session("ModeOfOperation")
                Else
                    strCVmodeOfOperation = ""
                End If
            Else
                strCVmodeOfOperation = ""
            End If
            Return strCVmodeOfOperation
        End Get
        Set(ByVal value As String)
            strCVmodeOfOperation = value
        End Set
    End Property

    '-----------------------------------------------------------------------------------------------------
    'Property      : getReferenceValue
    'Purpose       : Current Transaction reference value
    'Date Written  : 4-Jul-2008
    'Date Modified :
    '-----------------------------------------------------------------------------------------------------
    Public Property getReferenceValue() As String
        Get
            ' A Nothing, empty or all-blank value becomes the integer 0 converted to the string
            ' "0"; it is stored back, so later reads also return "0".
            If strCVhdnRefValue = Nothing OrElse strCVhdnRefValue.Trim = "" Then
                strCVhdnRefValue = 0
            End If
            Return strCVhdnRefValue
        End Get
        Set(ByVal value As String)
            strCVhdnRefValue = value
        End Set
    End Property

    '-----------------------------------------------------------------------------------------------------
    'Property      : ApplicationUserID
    'Purpose       : Current UserID
    'Date Written  : 4-Jul-2008
    'Date Modified :
    '-----------------------------------------------------------------------------------------------------
    Public Property ApplicationUserID() As String
        Get
            ' Returns Session("AppUserID") or ""; a value given to the setter is overwritten on
            ' the next read whenever HttpContext.Current is available.
            If IsNothing(System.Web.HttpContext.Current.Session) = False Then
                If IsNothing(System.Web.HttpContext.Current.Session("AppUserID")) = False Then
                    strCVAppUserID = System.Web.HttpContext.Current.Session("AppUserID")
                Else
                    strCVAppUserID = ""
                End If
            Else
                strCVAppUserID = ""
            End If
            Return strCVAppUserID
        End Get
        Set(ByVal value As String)
            strCVAppUserID = value
        End Set
    End Property
#End Region

    'Membe Name: cfDisplayServerSideMessage                      
    'Parameters:
    '       Page       PageName
    '       String     ErrorID
    '       String     strLVMessage
    '       String     HiddenFieldName
    '                                   
    'Types  : Class                              
    'Return : String
    'Purpose: Function to display error message on Server side. It sets the message values and returns the screen to display error message.
    'Date Devlopment: 10 Sep 2007          Modify Date: 
    '--------------------------------------------------------------------------------------------------
    Public Function cfDisplayServerSideMessage(ByVal PageName As System.Web.UI.Page, ByVal ErrorID As String, ByVal strLVMessage As String, Optional ByVal HiddenFieldName As String = "") As String
        ' Relative path of the message page, which is appended to the application path below.
        Dim strLVPageURL As String = ""
        Dim strLVErrMsgScrID As String = "/Common/frmMessageBox.aspx"
        ' For example, a form "frmProposal" with ErrorID "E12" gives the header "frmProposal-E12",
        ' and an empty ErrorID gives just "frmProposal". The page must have a server form, because
        ' Form.Name is read directly.
        If (ErrorID <> "") Then
            strCVErrorMessageHeader = PageName.Form.Name & "-" & ErrorID
        Else
            strCVErrorMessageHeader = PageName.Form.Name
        End If

        ' Parsing must run before the URL is built, because it fills the alert, severity and
        ' custom-message values and may add the product-code prefix to the header. That method
        ' reads the header field itself; the ErrorID argument it receives is not used there.
        csSetParamValuesForMessage(strLVMessage, strCVErrorMessageHeader)
        ErrorMessageHeader() = strCVErrorMessageHeader

        ' ErrMsgID, Alert and SeverityLevel carry whatever the parse left in those fields. Alert
        ' and severity come from the last matched row, and strCVMsgID is cleared after each parsed
        ' fragment.
        strLVPageURL = PageName.Request.ApplicationPath & strLVErrMsgScrID & "?ErrorID=" & strCVErrorMessageHeader & "&ConfExHndl=Y" & "&ErrMsgID=" & strCVMsgID & "&Alert=" & strcvAlert & "&SeverityLevel=" & strCVSeverityLevel

        ' A custom flag raised by any fragment marks the whole display as a hybrid message for the
        ' message page.
        If (boolCVIsCustomMessage) Then
            strLVPageURL = strLVPageURL & "&ConfHybridMsg=Y"
        End If
        ' Logs the raw structured input as received, not the formatted text.
        csExceptionLogging(strLVMessage)
        ' Every apostrophe is removed from the finished URL, including any inside the header or
        ' message values.
        Return Replace(strLVPageURL, "'", "")
    End Function

    'Membe Name: csDisplayMessage                      
    'Parameters:
    '           
    '                                   
    'Types  :                              
    'Return :
    'Purpose: Function to return the message rows matching the given message details.
    'Date Devlopment: 10 Sep 2007          Modify Date: 
    '--------------------------------------------------------------------------------------------------
    Public Function csDisplayMessage(ByVal strLVMessageID As String, ByVal strLVProductCode As String, ByVal strLVDataType As String, ByVal strLVPageName As String, ByVal strLVExType As String, ByVal strLVMsgID As String) As System.Data.DataRow()
        ' Array of matching rows; callers read only element 0 and its columns by position, so the
        ' column order of gen_message_structure matters.
        Dim objFilteredRow() As System.Data.DataRow
        Dim objFilteredRowLVMessageID() As System.Data.DataRow
        Dim objLVDataTable As System.Data.DataTable
        Dim strLVSQLString As String = ""
        Dim strLVDVFilterStatement As String = ""
        Dim strLVDVFilterStatementProduct As String = ""
        Dim strLVReturnString As String = ""
        Dim strLVErrMsgID As String = ""
        Dim strLVMessage As String
        Dim strLVModeWiseMessage As String = ""

        ' Any exception during the query or the filtering is swallowed, and the function then
        ' returns Nothing, which callers treat the same as no match.
        Try
            ' Without an HTTP context there is no cache, so a single numeric message ID is read
            ' straight from the database. A non-numeric ID, including a comma list such as
            ' "45,46", returns Nothing.
            If IsNothing(System.Web.HttpContext.Current) Then
                If Not IsNumeric(strLVMessageID) Then
                    Return Nothing
                End If
                strLVSQLString = "Select * from gen_message_structure where Num_Message_ID = " & strLVMessageID

                Dim ObjDataObjectClass As DataObjectClass = New DataObjectClass
                ' Wraps the single row in a one-element array so that both paths give callers the
                ' same shape; a missing row yields Nothing instead.
                objFilteredRowLVMessageID = New System.Data.DataRow(0) {}
                objFilteredRowLVMessageID(0) = ObjDataObjectClass.getSQLDataRow(strLVSQLString)
                ObjDataObjectClass = Nothing

                If Not objFilteredRowLVMessageID(0) Is Nothing Then
                    Return objFilteredRowLVMessageID
                Else
                    Return Nothing
                End If
            Else

                ' Loads the table into the cache on a miss. If loading fails, the cache stays
                ' empty and the Nothing check below returns Nothing.
                If IsNothing(HttpContext.Current.Cache.Item("Message")) Then
                    csGetMessageDetailsFromDataBase()
                End If
                objLVDataTable = HttpContext.Current.Cache.Item("Message")

                If Not objLVDataTable Is Nothing Then
                    ' When all four criteria are empty, no filter runs, and the array variable,
                    ' never assigned, is returned as Nothing.
                    If ((strLVMessageID = "") And (strLVProductCode = "") And (strLVDataType = "") And (strLVPageName = "")) Then
                        'No statement to execute
                    Else
                        If (strLVMessageID <> "") Then
                            ' Message IDs take precedence over every other criterion, and the
                            ' comma list is placed directly in the IN clause; for example, "45,46"
                            ' gives "Num_Message_ID in (45,46)".
                            objFilteredRowLVMessageID = objLVDataTable.Select("Num_Message_ID in (" & strLVMessageID + ")")
                        Else
                            Select Case strLVExType
                                ' Cast errors are matched on data type. The filter tries product +
                                ' data type + form, then product + data type, then data type
                                ' alone, moving to the next step only when the previous one found
                                ' nothing.
                                Case "System.InvalidCastException"
                                    ' An empty product code becomes 0 in the product filters.
                                    objFilteredRowLVMessageID = objLVDataTable.Select("NUM_PRODUCT_CODE= " & IIf(strLVProductCode = "", 0, strLVProductCode) & " AND TXT_PROD_NODE_DATATYPE='" & strLVDataType & "' AND TXT_FORM_NAME='" & strLVPageName & "'")
                                    If IsNothing(objFilteredRowLVMessageID) Or (objFilteredRowLVMessageID.Length = 0) Then
                                        objFilteredRowLVMessageID = objLVDataTable.Select("NUM_PRODUCT_CODE= " & IIf(strLVProductCode = "", 0, strLVProductCode) & " AND TXT_PROD_NODE_DATATYPE='" & strLVDataType & "'")
                                        If IsNothing(objFilteredRowLVMessageID) Or (objFilteredRowLVMessageID.Length = 0) Then
                                            objFilteredRowLVMessageID = objLVDataTable.Select("TXT_PROD_NODE_DATATYPE='" & strLVDataType & "'")
                                        End If
                                    End If

                                ' Other exception types follow the same cascade on TXT_EX_TYPE.
                                ' For example, product "" and type "X" on form "frmA" first filter
                                ' "NUM_PRODUCT_CODE= 0 AND TXT_EX_TYPE='X' AND
                                ' TXT_FORM_NAME='frmA'".
                                Case Else
                                    objFilteredRowLVMessageID = objLVDataTable.Select("NUM_PRODUCT_CODE= " & IIf(strLVProductCode = "", 0, strLVProductCode) & " AND TXT_EX_TYPE='" & strLVExType & "' AND TXT_FORM_NAME='" & strLVPageName & "'")
                                    If IsNothing(objFilteredRowLVMessageID) Or (objFilteredRowLVMessageID.Length = 0) Then
                                        objFilteredRowLVMessageID = objLVDataTable.Select("NUM_PRODUCT_CODE= " & IIf(strLVProductCode = "", 0, strLVProductCode) & " AND TXT_EX_TYPE='" & strLVExType & "'")
                                        If IsNothing(objFilteredRowLVMessageID) Or (objFilteredRowLVMessageID.Length = 0) Then
                                            objFilteredRowLVMessageID = objLVDataTable.Select("TXT_EX_TYPE='" & strLVExType & "'")
                                        End If
                                    End If
                            End Select

                        End If
                    End If
                    ' This can hold several rows or none; an empty array reaches callers as "no
                    ' message found".
                    Return objFilteredRowLVMessageID
                Else
                    Return Nothing
                End If
            End If
        Catch ex As Exception
        Finally
        End Try
    End Function

    'Membe Name: csGetMessageDetailsFromDataBase                      
    'Parameters:
    'Types  :                              
    'Return :
    '--------------------------------------------------------------------------------------------------
    Private Sub csGetMessageDetailsFromDataBase()
        Dim strSPVariableName As String = ""
        ' Loads the whole message table at once; individual lookups are then done in memory with
        ' DataTable.Select.
        strSPVariableName = "Select * from gen_message_structure"
        Try
            Dim objDataObjectClass As DataObjectClass = New DataObjectClass
            ' The loaded table is kept in objdtErrorDetails as well as being cached.
            objdtErrorDetails = objDataObjectClass.getSQLDataTable(strSPVariableName)
            addItemToCache(objdtErrorDetails)
        Catch ex As Exception
            ' On failure nothing is cached, so the next csDisplayMessage call on a cache miss
            ' tries the database again.
            strErrorMessage = "Message :" & ex.Message
        Finally
        End Try
    End Sub

    'Membe Name: addItemToCache                      
    'Parameters:
    'Types  :                              
    'Return :
    '--------------------------------------------------------------------------------------------------
    Private Sub addItemToCache(ByVal mdvItemToAdd As Data.DataTable)
        Try
            Dim onRemove As CacheItemRemovedCallback = AddressOf cacheAlreadyRemoved
            ' Cache.Insert replaces any existing "Message" item, and no expiration or dependency
            ' arguments are given.
            System.Web.HttpContext.Current.Cache.Insert("Message", mdvItemToAdd)
            Exit Sub
        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
        Finally

        End Try
    End Sub

    'Membe Name: cacheAlreadyRemoved                     
    'Parameters:
    'Types  :                              
    'Return :
    '--------------------------------------------------------------------------------------------------
    Private Sub cacheAlreadyRemoved(ByVal key As String, ByVal value As Object, ByVal reason As System.Web.Caching.CacheItemRemovedReason)
        ' if the item was explicitly removed from the cache by a call 
        ' to the .Remove(...) method, or the cache item expired, then 
        ' we need to simply re - add it to the cache
        If (reason = CacheItemRemovedReason.Removed) Or (reason = CacheItemRemovedReason.Expired) Then
            If IsNothing(objdtErrorDetails) = True Then
                objdtErrorDetails = getDataTable()
            End If
            If (objdtErrorDetails.Rows.Count > 0) And IsNothing(objdtErrorDetails) = False Then
                addItemToCache(objdtErrorDetails)
            End If
        End If
    End Sub

    'Membe Name: getDataTable                      
    'Parameters:
    'Types  :                              
    'Return :
    '--------------------------------------------------------------------------------------------------
    Private Function getDataTable() As System.Data.DataTable
        Dim tdtProductDetails As New System.Data.DataTable
        Try
            tdtProductDetails = DirectCast(HttpContext.Current.Application("myTable"), System.Data.DataTable)
            getDataTable = tdtProductDetails

        Catch ex As Exception
            strErrorMessage = "Message :" & ex.Message
        End Try
    End Function

    'Membe Name: csSetParamValuesForMessage                      
    'Parameters:
    '       String     strLVMessage
    'Types  : Class                              
    'Return : string
    'Purpose: Set values of local variable for display error message.
    'Date Devlopment: 10 Sep 2007          Modify Date: 
    '--------------------------------------------------------------------------------------------------
    Public Sub csSetParamValuesForMessage(ByVal strLVMessage As String, ByVal ErrorID As String)
        ' Fragments of the input, split on "<#>".
        Dim arrLVParamBasedMessage As Array
        Dim arrLVFieldBasedMessage As Array
        Dim objLVFilteredRow() As DataRow
        Dim i, j As Integer
        ' Marks that a key field was recognized in the current fragment. It is reset once per
        ' fragment, not per field, so free text is collected only until the first key field in
        ' that fragment.
        Dim boolLVValueUpdated As Boolean
        ' For example, "Bad input<*>ErrMsgID<~>3<*>PRODCODE<~>101<*>MSGID<~>45<#>" splits into the
        ' fragment before "<#>" and an empty trailing fragment.
        arrLVParamBasedMessage = Split(strLVMessage, "<#>")
        Dim strLVErrorMessage As String = ""
        boolLVValueUpdated = False

        If Not IsNothing(arrLVParamBasedMessage) Then
            ' A text with no "<#>" gives a single element and goes to the plain-message branch at
            ' the end.
            If (arrLVParamBasedMessage.Length > 1) Then
                For i = 0 To arrLVParamBasedMessage.Length - 1
                    boolLVValueUpdated = False
                    ' The fragment above splits into "Bad input", "ErrMsgID<~>3", "PRODCODE<~>101"
                    ' and "MSGID<~>45".
                    arrLVFieldBasedMessage = Split(arrLVParamBasedMessage(i), "<*>")
                    If Not IsNothing(arrLVFieldBasedMessage) Then
                        If (arrLVFieldBasedMessage.Length > 1) Then
                            For j = 0 To arrLVFieldBasedMessage.Length - 1
                                ' Keys are found with a case-sensitive Contains, and the value is
                                ' the text after the first "<~>". An empty value, as in
                                ' "PRODCODE<~>", still overwrites the field with "".
                                If (arrLVFieldBasedMessage(j).ToString.Contains("PRODCODE<~>")) Then
                                    strCVProductCode = Split((arrLVFieldBasedMessage(j)), "<~>")(1).ToString
                                    boolLVValueUpdated = True
                                End If
                                If (arrLVFieldBasedMessage(j).ToString.Contains("EXTYPE<~>")) Then
                                    strCVExType = Split((arrLVFieldBasedMessage(j)), "<~>")(1).ToString
                                    boolLVValueUpdated = True
                                End If
                                If (arrLVFieldBasedMessage(j).ToString.Contains("DATATYPE<~>")) Then
                                    strCVDataType = Split((arrLVFieldBasedMessage(j)), "<~>")(1).ToString
                                    boolLVValueUpdated = True
                                End If
                                If (arrLVFieldBasedMessage(j).ToString.Contains("MSGID<~>")) Then
                                    ' A message ID whose text is already contained in the
                                    ' accumulated list is skipped. Otherwise it is appended with a
                                    ' comma, so two MSGID fields give "45,46".
                                    If Not (cfCheckForDuplicateMessage(strCVMessageID, Split((arrLVFieldBasedMessage(j)), "<~>")(1).ToString)) Then
                                        If (strCVMessageID = "") Then
                                            strCVMessageID = Split((arrLVFieldBasedMessage(j)), "<~>")(1).ToString
                                        Else
                                            strCVMessageID = strCVMessageID & "," & Split((arrLVFieldBasedMessage(j)), "<~>")(1).ToString
                                        End If
                                        boolLVValueUpdated = True
                                    End If
                                End If
                                ' Both the form-name key and the service-name key fill the page
                                ' name used by the form-level filters.
                                If (arrLVFieldBasedMessage(j).ToString.Contains("FRMNAME<~>") Or arrLVFieldBasedMessage(j).ToString.Contains("SRVNAME<~>")) Then
                                    strCVPageName = Split((arrLVFieldBasedMessage(j)), "<~>")(1).ToString
                                    boolLVValueUpdated = True
                                End If
                                ' The duplicate test compares against the accumulated formatted
                                ' message, not strCVErrorMsg; new text is concatenated to
                                ' strCVErrorMsg with no separator.
                                If (arrLVFieldBasedMessage(j).ToString.Contains("Error<~>")) Then
                                    If Not (cfCheckForDuplicateMessage(strCVErrorMessage, Split((arrLVFieldBasedMessage(j)), "<~>")(1).ToString)) Then
                                        If (strCVErrorMsg = "") Then
                                            strCVErrorMsg = Split((arrLVFieldBasedMessage(j)), "<~>")(1).ToString
                                        Else
                                            strCVErrorMsg = strCVErrorMsg & Split((arrLVFieldBasedMessage(j)), "<~>")(1).ToString
                                        End If
                                        boolLVValueUpdated = True
                                    End If
                                End If
                                ' ErrMsgID values join with ":", so "3" and then "7" give "3:7".
                                If (arrLVFieldBasedMessage(j).ToString.Contains("ErrMsgID<~>")) Then
                                    If (strCVMsgID = "") Then
                                        strCVMsgID = Split((arrLVFieldBasedMessage(j)), "<~>")(1).ToString
                                    Else
                                        strCVMsgID = strCVMsgID & ":" & Split((arrLVFieldBasedMessage(j)), "<~>")(1).ToString
                                    End If
                                    boolLVValueUpdated = True
                                End If

                                If (arrLVFieldBasedMessage(j).ToString.Contains("DefVal<~>")) Then
                                    strCVDefVal = Split((arrLVFieldBasedMessage(j)), "<~>")(1).ToString
                                    boolLVValueUpdated = True
                                End If

                                ' In the example, "Bad input" comes before any key field, so " Bad
                                ' input" is added to the free text that later leads
                                ' UnFormattedErrorMessage.
                                If Not boolLVValueUpdated Then
                                    If (Convert.ToString(arrLVFieldBasedMessage(j)) <> "") Then
                                        strLVErrorMessage = strLVErrorMessage & " " & Convert.ToString(arrLVFieldBasedMessage(j))
                                    End If
                                End If
                            Next
                            ' A fragment with fields but no exception type counts as custom. The
                            ' empty trailing fragment after the final "<#>" has only one element,
                            ' so it also sets the custom flag in the Else branch.
                            If (strCVExType = "") Then
                                boolCVIsCustomMessage = True
                            End If
                        Else
                            boolCVIsCustomMessage = True
                        End If
                    Else
                        boolCVIsCustomMessage = True
                    End If

                    ' Only fragments with an exception type expose their Error text as the
                    ' technical message.
                    If (strCVExType <> "") Then
                        TechErrorMessage = strCVErrorMsg
                    End If
                    ' The lookup runs for every fragment, including the empty trailing one. That
                    ' fragment has cleared fields but still carries the product code.
                    objLVFilteredRow = csDisplayMessage(strCVMessageID, strCVProductCode, strCVDataType, strCVPageName, strCVExType, strCVMsgID)
                    If Not IsNothing(objLVFilteredRow) Then
                        If (objLVFilteredRow.Length > 0) Then
                            ' When a row matches, column 0 becomes the colored heading, with ":"
                            ' and the ErrMsgID values only when there are some, and column 1 is
                            ' the body with its placeholders filled from DefVal.
                            If (strCVMsgID.Trim = "") Then
                                strCVErrorMessage = strCVErrorMessage & " {Color} " & objLVFilteredRow.GetValue(0)(0) & strCVMsgID & " {EndColor}  {NewLine} " & _
                                                    If(IsDBNull(objLVFilteredRow.GetValue(0)(1)), "", cfFormatMessageWithDynamicValue(objLVFilteredRow.GetValue(0)(1), strCVDefVal)) & " {NewLine} {NewLine} "
                            Else
                                strCVErrorMessage = strCVErrorMessage & " {Color} " & objLVFilteredRow.GetValue(0)(0) & ":" & strCVMsgID & " {EndColor}  {NewLine} " & _
                                                    If(IsDBNull(objLVFilteredRow.GetValue(0)(1)), "", cfFormatMessageWithDynamicValue(objLVFilteredRow.GetValue(0)(1), strCVDefVal)) & " {NewLine} {NewLine} "
                            End If


                            ' The first unformatted entry starts the text; later entries are
                            ' appended after a single space.
                            If (String.IsNullOrEmpty(strCVUnFormattedErrorMessage)) Then
                                strCVUnFormattedErrorMessage = objLVFilteredRow.GetValue(0)(0) & ":" & strCVMsgID & ", " & _
                                                               If(IsDBNull(objLVFilteredRow.GetValue(0)(1)), "", cfFormatMessageWithDynamicValue(objLVFilteredRow.GetValue(0)(1), strCVDefVal))
                            Else
                                strCVUnFormattedErrorMessage = strCVUnFormattedErrorMessage & " " & objLVFilteredRow.GetValue(0)(0) & ":" & strCVMsgID & ", " & _
                                                               If(IsDBNull(objLVFilteredRow.GetValue(0)(1)), "", cfFormatMessageWithDynamicValue(objLVFilteredRow.GetValue(0)(1), strCVDefVal))
                            End If

                            ' Alert and severity are overwritten by each matched fragment, so the
                            ' last match wins.
                            strcvAlert = IIf(IsDBNull(objLVFilteredRow.GetValue(0)(2)), "", objLVFilteredRow.GetValue(0)(2))
                            strCVSeverityLevel = IIf(IsDBNull(objLVFilteredRow.GetValue(0)(3)), "", objLVFilteredRow.GetValue(0)(3))
                        Else
                            ' With no matching row, the fragment's own Error text is shown under
                            ' its ErrMsgID heading. A fragment with neither a row nor Error text
                            ' adds nothing.
                            If (strCVErrorMsg <> "") Then
                                strCVErrorMessage = strCVErrorMessage & " {Color} " & strCVMsgID & " {EndColor} {NewLine} " & _
                                                                        cfFormatMessageWithDynamicValue(strCVErrorMsg, strCVDefVal) & " {NewLine} {NewLine} "

                                If (String.IsNullOrEmpty(strCVUnFormattedErrorMessage)) Then
                                    strCVUnFormattedErrorMessage = strCVMsgID & ", " & _
                                                                   cfFormatMessageWithDynamicValue(strCVErrorMsg, strCVDefVal)
                                Else
                                    strCVUnFormattedErrorMessage = strCVUnFormattedErrorMessage & " " & strCVMsgID & ", " & _
                                                                   cfFormatMessageWithDynamicValue(strCVErrorMsg, strCVDefVal)
                                End If
                            End If
                        End If
                    Else
                        ' The same fallback applies when the lookup returned Nothing, which
                        ' happens on an exception or when every criterion was empty.
                        If (strCVErrorMsg <> "") Then
                            strCVErrorMessage = strCVErrorMessage & " {Color} " & strCVMsgID & " {EndColor} {NewLine} " & _
                                                                    cfFormatMessageWithDynamicValue(strCVErrorMsg, strCVDefVal) & " {NewLine} {NewLine} "

                            If (String.IsNullOrEmpty(strCVUnFormattedErrorMessage)) Then
                                strCVUnFormattedErrorMessage = strCVMsgID & ", " & _
                                                               cfFormatMessageWithDynamicValue(strCVErrorMsg, strCVDefVal)
                            Else
                                strCVUnFormattedErrorMessage = strCVUnFormattedErrorMessage & " " & strCVMsgID & ", " & _
                                                               cfFormatMessageWithDynamicValue(strCVErrorMsg, strCVDefVal)
                            End If
                        End If
                    End If

                    ' Clears the per-fragment fields so the next fragment starts fresh; the
                    ' product code, DefVal and accumulated messages are kept.
                    strCVErrorMsg = ""
                    strCVMessageID = ""
                    strCVDataType = ""
                    strCVPageName = ""
                    strCVExType = ""
                    strCVMsgID = ""

                Next

                ' For example, product "101" turns the header "frmProposal-E12" into
                ' "101-frmProposal-E12".
                If (strCVProductCode <> "") Then
                    strCVErrorMessageHeader = strCVProductCode & "-" & strCVErrorMessageHeader
                End If

                ErrorMessage() = strCVErrorMessage
                ' The unformatted result places the free text collected from all fragments before
                ' the per-fragment entries.
                UnFormattedErrorMessage() = strLVErrorMessage & vbNewLine & strCVUnFormattedErrorMessage

            Else
                ' Input without "<#>" is shown as is in both forms and always counts as a custom
                ' message.
                boolCVIsCustomMessage = True
                ErrorMessage() = strLVMessage
                UnFormattedErrorMessage() = strLVMessage
            End If
        End If
    End Sub

    'Membe Name: cfCheckForDuplicateMessage                      
    'Parameters:
    '           strLVFinalMessage - final message
    '           strLVCurrentMessage - Current misisng message
    'Types  :  Boolean                             
    'Return : Boolean
    'Purpose: Function to chec whether missing message is added in final message 
    'Date Devlopment: 010908 
    '--------------------------------------------------------------------------------------------------
    Private Function cfCheckForDuplicateMessage(ByVal strLVFinalMessage As String, ByVal strLVCurrentMessage As String) As Boolean
        ' Plain substring containment, so "45" counts as present in "145,7", and an empty current
        ' value always counts as present.
        If strLVFinalMessage.Contains(strLVCurrentMessage) Then
            Return True
        Else
            Return False
        End If
    End Function

    'Membe Name: cfFormatMessageWithDynamicValue                      
    'Parameters:
    '           strLVMsg - Message
    '           strLVDefValues - Dynamic values
    'Types  : String                             
    'Return : String
    'Purpose: Function to return the formatted message 
    'Date Devlopment: 010908 
    '--------------------------------------------------------------------------------------------------
    Private Function cfFormatMessageWithDynamicValue(ByVal strLVMsg As String, ByVal strLVDefValues As String) As String
        Dim i As Integer
        Dim arrLVDefValue As Array
        ' Each comma-separated value replaces the next remaining "[@%]". For example, "Limit [@%]
        ' to [@%]" with "5,10" gives "Limit 5 to 10".
        arrLVDefValue = strLVDefValues.Split(","c)
        If Not IsNothing(arrLVDefValue) Then
            For i = 0 To arrLVDefValue.Length - 1
                ' Replace with start 1 and count 1 swaps only the first remaining placeholder.
                ' Values beyond the number of placeholders have no effect, and an empty DefVal
                ' replaces the first placeholder with "".
                strLVMsg = Replace(strLVMsg, "[@%]", arrLVDefValue(i), 1, 1)
            Next
        End If
        Return strLVMsg
    End Function

    'Membe Name: cfGetExeptionMessage                      
    'Parameters:
    '           strLVErrorText - Message
    '           exLVException -  default exception object 
    'Types  : Exception , String , String                          
    'Return : Exception and string
    'Purpose: To forming string for message 
    'Date Devlopment: 010908           Modify Date: 08102008
    '--------------------------------------------------------------------------------------------------

    Public Function cfGetExeptionMessage(ByVal exLVException As Exception, ByVal strLVErrorText As String, Optional ByVal strLVProdCode As String = "", Optional ByVal strCVNodeIndx As String = "") As String

        Dim strLVExtException As String
        Try

            ' Cast errors are identified by the full type name, the same name csDisplayMessage
            ' uses to choose its data-type filters.
            If (exLVException.GetType().ToString.Equals("System.InvalidCastException")) Then

                ' The name of the method that threw, upper-cased, selects the DATATYPE value; for
                ' example, "ToDate" becomes "TODATE" and maps to Date.
                strLVExtException = exLVException.TargetSite.Name.ToUpper()

                ' When the method name matches none of the branches, no fragment is appended, and
                ' the text comes back unchanged.
                If strLVExtException = "TODATE" Then

                    strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>EXTYPE<~>" & exLVException.GetType().ToString & _
                                     "<*>DATATYPE<~>" & "Date" & _
                                     "<*>Error<~>" & exLVException.ToString & "<#>"

                ElseIf strLVExtException = "TOSTRING" Then

                    strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>EXTYPE<~>" & exLVException.GetType().ToString & _
                                     "<*>DATATYPE<~>" & "String" & _
                                     "<*>Error<~>" & exLVException.ToString & "<#>"

                ElseIf strLVExtException = "TOINTEGER" Then
                    strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>EXTYPE<~>" & exLVException.GetType().ToString & _
                                     "<*>DATATYPE<~>" & "Integer" & _
                                     "<*>Error<~>" & exLVException.ToString & "<#>"

                ElseIf strLVExtException = "TODOUBLE" Then
                    strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>EXTYPE<~>" & exLVException.GetType().ToString & _
                                     "<*>DATATYPE<~>" & "Double" & _
                                     "<*>Error<~>" & exLVException.ToString & "<#>"

                ElseIf strLVExtException = "TODECIMAL" Then
                    strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>EXTYPE<~>" & exLVException.GetType().ToString & _
                                     "<*>DATATYPE<~>" & "Decimal" & _
                                     "<*>Error<~>" & exLVException.ToString & "<#>"

                ElseIf strLVExtException = "TOOBJECT" Then
                    strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>EXTYPE<~>" & exLVException.GetType().ToString & _
                                     "<*>DATATYPE<~>" & "Object" & _
                                     "<*>Error<~>" & exLVException.ToString & "<#>"

                ElseIf strLVExtException = "TOCHAR" Then
                    strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>EXTYPE<~>" & exLVException.GetType().ToString & _
                                     "<*>DATATYPE<~>" & "Char" & _
                                     "<*>Error<~>" & exLVException.ToString & "<#>"

                ElseIf strLVExtException = "TOBOOLEAN" Then
                    strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>EXTYPE<~>" & exLVException.GetType().ToString & _
                                     "<*>DATATYPE<~>" & "Boolean" & _
                                     "<*>Error<~>" & exLVException.ToString & "<#>"

                ElseIf strLVExtException = "TOBYTE" Then
                    strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>EXTYPE<~>" & exLVException.GetType().ToString & _
                                     "<*>DATATYPE<~>" & "Byte" & _
                                     "<*>Error<~>" & exLVException.ToString & "<#>"

                ElseIf strLVExtException = "TOLONG" Then
                    strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>EXTYPE<~>" & exLVException.GetType().ToString & _
                                     "<*>DATATYPE<~>" & "Long" & _
                                     "<*>Error<~>" & exLVException.ToString & "<#>"

                ElseIf strLVExtException = "TOSBYTE" Then
                    strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>EXTYPE<~>" & exLVException.GetType().ToString & _
                                     "<*>DATATYPE<~>" & "SByte" & _
                                     "<*>Error<~>" & exLVException.ToString & "<#>"

                ElseIf strLVExtException = "TOSHORT" Then
                    strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>EXTYPE<~>" & exLVException.GetType().ToString & _
                                     "<*>DATATYPE<~>" & "Short" & _
                                     "<*>Error<~>" & exLVException.ToString & "<#>"

                ElseIf strLVExtException = "TOSINGLE" Then
                    strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>EXTYPE<~>" & exLVException.GetType().ToString & _
                                     "<*>DATATYPE<~>" & "Single" & _
                                     "<*>Error<~>" & exLVException.ToString & "<#>"

                ElseIf strLVExtException = "TOUINTEGER" Then
                    strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>EXTYPE<~>" & exLVException.GetType().ToString & _
                                     "<*>DATATYPE<~>" & "UInteger" & _
                                     "<*>Error<~>" & exLVException.ToString & "<#>"

                ElseIf strLVExtException = "TOULONG" Then
                    strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>EXTYPE<~>" & exLVException.GetType().ToString & _
                                     "<*>DATATYPE<~>" & "ULong" & _
                                     "<*>Error<~>" & exLVException.ToString & "<#>"

                ElseIf strLVExtException = "TOUSHORT" Then
                    strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>EXTYPE<~>" & exLVException.GetType().ToString & _
                                     "<*>DATATYPE<~>" & "UShort" & _
                                     "<*>Error<~>" & exLVException.ToString & "<#>"

                End If


            Else

                ' Non-cast exceptions get a fragment without DATATYPE, so the lookup uses the
                ' exception-type cascade; the Error field carries the full ToString text, which
                ' becomes the technical message.
                strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                 "<*>PRODCODE<~>" & strLVProdCode & _
                                 "<*>EXTYPE<~>" & exLVException.GetType().ToString & _
                                 "<*>Error<~>" & exLVException.ToString & "<#>"

            End If
            ' The result is the caller's text with one new "<#>"-terminated fragment; callers can
            ' chain calls to build several fragments.
            cfGetExeptionMessage = strLVErrorText
        Catch ex As Exception
            ' Any exception while building the text returns "", which discards the caller's
            ' earlier text as well.
            cfGetExeptionMessage = ""
        End Try

    End Function

    'Membe Name: cfGetAlertMessage                      
    'Parameters:
    '           strLVErrorText - Message ID
    '           strLVErrorMessage - error message
    'Types  : String                             
    'Return : String
    'Purpose: Return error messages with niddyflag.
    'Date Devlopment: 010908 
    '--------------------------------------------------------------------------------------------------
    Public Function cfGetAlertMessage(ByVal strLVErrorText As String, Optional ByVal strLVErrorMessage As String = "", Optional ByVal strLVProdCode As String = "", Optional ByVal strCVNodeIndx As String = "", Optional ByVal strLVMessageID As String = "", Optional ByVal strLVDefaultValues As String = "") As String
        Try
            ' Without a message ID, the fragment carries the given text in its Error field and
            ' starts on a new line. That text is shown under its ErrMsgID heading unless the
            ' product or form filters match a row.
            If (strLVMessageID = "") Then
                If (strLVDefaultValues = "") Then
                    strLVErrorText = strLVErrorText & vbNewLine & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>Error<~>" & strLVErrorMessage & "<#>"
                Else
                    strLVErrorText = strLVErrorText & vbNewLine & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>Error<~>" & strLVErrorMessage & _
                                     "<*>DefVal<~>" & strLVDefaultValues & "<#>"
                End If
            Else
                ' With a message ID, the table row supplies the text, and DefVal fills its
                ' placeholders when values are given.
                If (strLVDefaultValues = "") Then
                    strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>MSGID<~>" & strLVMessageID & "<#>"
                Else
                    strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                     "<*>PRODCODE<~>" & strLVProdCode & _
                                     "<*>MSGID<~>" & strLVMessageID & _
                                     "<*>DefVal<~>" & strLVDefaultValues & "<#>"
                End If

            End If
            cfGetAlertMessage = strLVErrorText
        Catch exError As Exception
            cfGetAlertMessage = ""
        End Try
    End Function

    'Membe Name: cfGetFixedMessage                      
    'Parameters:
    '           strLVErrorText - hard coded message
    '           strLVMessageID - CVMS code
    '           strLVDefaultValues - variables if any
    'Types  : String                             
    'Return : String
    'Purpose: Return return structured message.
    'Date Devlopment: 010908           
    '--------------------------------------------------------------------------------------------------
    Public Function cfGetFixedMessage(ByVal strLVErrorText As String, ByVal strLVMessageID As String, Optional ByVal strLVProdCode As String = "", Optional ByVal strCVNodeIndx As String = "", Optional ByVal strLVDefaultValues As String = "") As String
        Try
            ' DefVal is always written, even when empty, so parsing resets strCVDefVal to "" for
            ' this fragment.
            strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                             "<*>PRODCODE<~>" & strLVProdCode & _
                             "<*>MSGID<~>" & strLVMessageID & _
                             "<*>DefVal<~>" & strLVDefaultValues & "<#>"
            cfGetFixedMessage = strLVErrorText
        Catch ex As Exception
            cfGetFixedMessage = ""
        End Try
    End Function

    'Membe Name: cfGetFixedMessageFromDesigner                      
    'Parameters:
    '           strLVErrorText - hard coded message
    '           strLVMessage - custom message
    'Types  : String                             
    'Return : String
    'Purpose: Return return structured message.
    'Date Devlopment: 251008           
    '--------------------------------------------------------------------------------------------------
    Public Function cfGetFixedMessageFromDesigner(ByVal strLVErrorText As String, ByVal strLVMessage As String, Optional ByVal strLVProdCode As String = "", Optional ByVal strCVNodeIndx As String = "") As String
        Try
            ' The given text travels only as the Error field, with no message ID, so it is
            ' displayed only when no row matches.
            strLVErrorText = strLVErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                             "<*>PRODCODE<~>" & strLVProdCode & _
                             "<*>Error<~>" & strLVMessage & "<#>"
            cfGetFixedMessageFromDesigner = strLVErrorText
        Catch ex As Exception
            cfGetFixedMessageFromDesigner = ""
        End Try
    End Function

    'Membe Name: csLogError                      
    'Parameters:
    '           strLVErrorMessage - Custom error message
    '           strLVRefNo - reference number
    '           strLVRefDate - reference date
    '           strLVUserId - user ID
    '           strLVErrorCode- error ID
    '           strLVTechError - technical description 
    'Types  : String                             
    'Return : 
    'Purpose: To log the error which is displayed.
    'Date Devlopment: 150908           
    '--------------------------------------------------------------------------------------------------
    Public Sub csLogError(ByVal strLVErrorMessage As String, ByVal strLVRefNo As String, ByVal strLVRefDate As String, ByVal strLVUserID As String, ByVal strLVErrorCode As String, ByVal strLVTechError As String)
        Dim objLVDataObjectClass As DataObjectClass = New DataObjectClass
        Dim strLVSQLString As String = ""
        ' A non-numeric reference number is stored as 0. Every text value has its apostrophes
        ' doubled for the SQL string literals, and the time comes from the database's SYSDATE.
        strLVSQLString = "INSERT INTO INS.CNFGTR_MESSAGE_LOG(NUM_REF_NO,DAT_REF_DATE,TXT_ERROR_MSG,TXT_USER_ID,DAT_SYSTEM_TIME,TXT_ERROR_CODE,TXT_TECH_ERROR) VALUES (" & IIf(IsNumeric(strLVRefNo), strLVRefNo, 0) & ",'" & Replace(strLVRefDate, "'", "''") & "','" & Replace(strLVErrorMessage, "'", "''") & "','" & Replace(strLVUserID, "'", "''") & "',SYSDATE,'" & Replace(strLVErrorCode, "'", "''") & "','" & Replace(strLVTechError, "'", "''") & "')"
        Try
            ' Any failure of the insert is swallowed, so logging never interrupts the caller.
            objLVDataObjectClass.ExecuteSQL(strLVSQLString)
        Catch ex As Exception
            'Handle Exception
        Finally
        End Try

    End Sub

    Public Sub csExceptionLogging(ByVal strLVErrorMessage As String)
        Dim objdbUtility As dbutil = New dbutil
        Dim strPageName As String = ""
        ' Maps session mode codes to readable names; an unknown or empty mode gives an empty name.
        Select Case ModeofOperation
            Case "NEWPOLICY"
                strPageName = "New Policy"
            Case "PROPOSALMODIFICATION"
                strPageName = "Proposal Modification"
            Case "PROPOSALCANCELLATION"
                strPageName = "Proposal Cancellation"
            Case "VIEWPOLICY"
                strPageName = "View Policy"
            Case "VIEWPROPOSAL"
                strPageName = "View Proposal"
            Case "NILENDORSEMENT"
                strPageName = "Nil Endorsement"
            Case "NOTNILENDORSEMENT"
                strPageName = "Non Nil Endorsement"
            Case "CANCELLATIONENDORSEMENT"
                strPageName = "Cancellation Endorsement"
            Case "RENEWPOLICY"
                strPageName = "Renew Policy"
            Case "NEWFINALIZE"
                strPageName = "Finalize"
            Case Else
                strPageName = ""
        End Select

        ' In VB, a string compared with Nothing is compared as an empty string, so this branch
        ' runs exactly when the session URL is non-empty.
        If Not (NavigateURL = "") Or Not (NavigateURL = Nothing) Then
            Dim strOut As String = ""
            ' The raw message is passed in two argument positions, together with the mapped mode
            ' name, the session user, the reference value (blank becomes "0") and the session URL;
            ' 1001, 0 and "System" are passed as fixed values.
            objdbUtility.cfInsertRejectionDetails("", strPageName, New Decimal(1001), strLVErrorMessage, _
                               ApplicationUserID, New Decimal(0), _
                               strLVErrorMessage, "System", getReferenceValue, strOut, NavigateURL)
        Else
            Dim strOut As String = ""
            objdbUtility.cfInsertRejectionDetails("", strPageName, New Decimal(1001), strLVErrorMessage, _
                               ApplicationUserID, New Decimal(0), _
                               strLVErrorMessage, "System", getReferenceValue, strOut, "")
        End If
    End Sub

    'Membe Name: cfGetMessageIDWithLocalDetailsError                      
    'Parameters:
    '           strLVMessageID - Message ID
    '           strDetail - Loacl message
    'Types  : String                             
    'Return : String
    'Purpose: Return a message as CVMS and its details.
    'Date Devlopment: 230109           
    '--------------------------------------------------------------------------------------------------
    Public Function cfGetMessageIDWithLocalDetailsError(ByVal strLVMessageID As String, ByVal strDetailErrorMsg As String, Optional ByVal strLVProdCode As String = "", Optional ByVal strCVNodeIndx As String = "", Optional ByVal strLVDefaultValues As String = "") As String

        Try
            Dim strReturnMessage As String = ""

            ' Carries no leading text. The EXTYPE "CUSTOM_MESSAGE" makes the Error text become
            ' TechErrorMessage, while MSGID drives the lookup. If that ID finds no row, the Error
            ' text is shown instead.
            strReturnMessage = "<*>ErrMsgID<~>" & strCVNodeIndx & _
                               "<*>PRODCODE<~>" & strLVProdCode & _
                               "<*>MSGID<~>" & strLVMessageID & _
                               "<*>DefVal<~>" & strLVDefaultValues & "<*>EXTYPE<~>" & "CUSTOM_MESSAGE" & "<*>Error<~>" & strDetailErrorMsg & "<#>"


            Return strReturnMessage

        Catch ex As Exception
            Return ""
        End Try
    End Function

    'Membe Name: cfGetMessageIDWithProductNodeErrorAndLocalDetailsError                      
    'Parameters:
    '           strLVMessageID - Message ID
    '           strLVProductNodeErrorText - Product/node level error
    '           strLocalMsgASDetailErrorMsg - Local message
    'Types  : String                             
    'Return : String
    'Purpose: Return a message as CVMS, Product/Node msg and Local msg.
    'Date Devlopment: 230109           
    '--------------------------------------------------------------------------------------------------
    Public Function cfGetMessageIDWithProductNodeErrorAndLocalDetailsError(ByVal strLVMessageID As String, ByVal strLVProductNodeErrorText As String, ByVal strLocalMsgASDetailErrorMsg As String, Optional ByVal strLVProdCode As String = "", Optional ByVal strCVNodeIndx As String = "", Optional ByVal strLVDefaultValues As String = "") As String

        Try


            ' The product/node text leads the fragment as free text, and the local message rides
            ' in the Error field, which is shown only when the message ID finds no row.
            strLVProductNodeErrorText = strLVProductNodeErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                        "<*>PRODCODE<~>" & strLVProdCode & _
                                        "<*>MSGID<~>" & strLVMessageID & _
                                        "<*>DefVal<~>" & strLVDefaultValues & "<*>EXTYPE<~>" & "CUSTOM_MESSAGE" & "<*>Error<~>" & strLocalMsgASDetailErrorMsg & "<#>"


            Return strLVProductNodeErrorText

        Catch ex As Exception
            Return ""
        End Try
    End Function


    'Membe Name: cfGetMessageIDWithProductNodeErrorAsLocalDetailsError                      
    'Parameters:
    '           strLVMessageID - Message ID
    '           strLVProductNodeErrorText - Local msg as Product/Node msg.
    'Types  : String                             
    'Return : String
    'Purpose: Return a message combination like CVMS, Local msg as Product/Node msg.
    'Date Devlopment: 230109           
    '--------------------------------------------------------------------------------------------------
    Public Function cfGetMessageIDWithProductNodeErrorAsLocalDetailsError(ByVal strLVMessageID As String, ByVal strLVProductNodeErrorText As String, Optional ByVal strLVProdCode As String = "", Optional ByVal strCVNodeIndx As String = "", Optional ByVal strLVDefaultValues As String = "") As String

        Try


            ' The same text is used twice: once as the leading free text and once as the Error
            ' field, which also sets TechErrorMessage because EXTYPE is present.
            strLVProductNodeErrorText = strLVProductNodeErrorText & "<*>ErrMsgID<~>" & strCVNodeIndx & _
                                        "<*>PRODCODE<~>" & strLVProdCode & _
                                        "<*>MSGID<~>" & strLVMessageID & _
                                        "<*>DefVal<~>" & strLVDefaultValues & "<*>EXTYPE<~>" & "CUSTOM_MESSAGE" & "<*>Error<~>" & strLVProductNodeErrorText & "<#>"

            Return strLVProductNodeErrorText

        Catch ex As Exception
            Return ""
        End Try
    End Function

End Class
