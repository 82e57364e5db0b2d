' Holds the state that travels with a general-service call. GeneralServiceAppData is a mutable set
' of flags, identifiers and premium-detail objects exchanged through data-contract serialization,
' while Context and LogTransactionResult are value types whose contents are fixed once by their
' constructors. No member performs logic: every getter returns its field and every setter stores
' the value unchanged, with no validation, so Nothing and empty strings pass straight through.
' Which members cross a data-contract boundary is decided only by the DataMember attributes on the
' properties, not by the fields.
Imports System.Runtime.Serialization

''' <summary>
''' Two serialization routes apply. DataContractSerializer reads and writes only the properties
''' marked DataMember. The Serializable attribute lets field-based formatters copy every private
''' field, including both premium objects, whose types must then be serializable too for that route
''' to succeed.
''' </summary>
<DataContract()> _
<Serializable()> _
Public Class GeneralServiceAppData

    'Fields
    Private StrCVProductCode As String = ""
    Private boolCVSaveAsQuote As Boolean
    Private StrCVEndorsementSubType As String = ""
    Private boolCVIsProcessFlowTransaction As Boolean = False
    Private strCVProcessFlowGUID As String = ""
    Private boolCVCancellationNotice As Boolean
    Private boolCVRenewalNotice As Boolean
    ''' <summary>
    ''' Both premium objects are created eagerly. A freshly constructed instance therefore returns
    ''' an object from IndividualPremiumDetails and PolicyPremiumDetails unless a caller assigns
    ''' Nothing through the setter or deserialization leaves the member unset.
    ''' </summary>
    Private objCVIndividualPremium As New IndividualPremiumDetails
    Private objCVPolicyPremium As New PolicyPremiumDetails
    Private intBlockId As Integer
    Private boolCVOptionalServiceRunsIndenpendent As Boolean = False
    Private IsFirstTimePageLoadAfterFetch As Boolean = False
    ''' <summary>
    ''' This is the only flag that starts True. For example, New
    ''' GeneralServiceAppData().IsSaveOnWarning is True, but a deserialized instance whose payload
    ''' omits IsSaveOnWarning reads False.
    ''' </summary>
    Private blnCVIsSaveOnWarning As Boolean = True
    ''' <summary>
    ''' Unlike the initialized strings above, these reference, transaction, token and context
    ''' strings start as Nothing, so code that calls string methods on them needs a null check until
    ''' a value is assigned.
    ''' </summary>
    Private strReferenceNumber As String
    Private strModeOfOperation As String = ""
    Private boolCVWorkSheetRequired As Boolean
    Private boolCVIsNewProposalFetch As Boolean
    Private strCVUserRole As String = String.Empty
    Private boolCVNextButtonLogicRequired As Boolean = False
    Private strTransactionLockId As String
    Private strTransactionId As String
    Private strTransactionTime As String
    Private strAuthToken As String
    Private strServiceContext As String

    ' Properties
    <DataMember()> _
    Public Property ProductCode() As [String]
        Get
            Return StrCVProductCode
        End Get
        Set(ByVal value As String)
            StrCVProductCode = value
        End Set
    End Property

    <DataMember()> _
    Public Property SaveAsQuote() As Boolean
        Get
            Return boolCVSaveAsQuote
        End Get
        Set(ByVal value As Boolean)
            boolCVSaveAsQuote = value
        End Set
    End Property

    <DataMemberAttribute()> _
       Public Property EndorsementSubType() As String
        Get
            Return StrCVEndorsementSubType

        End Get
        Set(ByVal value As String)
            StrCVEndorsementSubType = value

        End Set
    End Property

    ''' <summary>
    ''' IsProcessFlowTransaction and ProcessFlowGUID carry no DataMember attribute, so
    ''' DataContractSerializer neither writes nor reads them. A value set before sending is lost on
    ''' the receiving side, where the instance reads False and Nothing rather than the empty-string
    ''' default.
    ''' </summary>
    Public Property IsProcessFlowTransaction() As Boolean
        Get
            Return boolCVIsProcessFlowTransaction
        End Get
        Set(ByVal value As Boolean)
            boolCVIsProcessFlowTransaction = value
        End Set
    End Property

    Public Property ProcessFlowGUID() As String
        Get
            Return strCVProcessFlowGUID
        End Get
        Set(ByVal value As String)
            strCVProcessFlowGUID = value
        End Set
    End Property

    <DataMemberAttribute()> _
     Public Property CancellationNotice() As Boolean
        Get
            Return boolCVCancellationNotice
        End Get
        Set(ByVal value As Boolean)
            boolCVCancellationNotice = value
        End Set
    End Property

    <DataMemberAttribute()> _
    Public Property RenewalNotice() As Boolean
        Get
            Return boolCVRenewalNotice
        End Get
        Set(ByVal value As Boolean)
            boolCVRenewalNotice = value
        End Set
    End Property

    <DataMemberAttribute()> _
    Public Property IndividualPremiumDetails() As IndividualPremiumDetails
        Get
            Return objCVIndividualPremium
        End Get
        Set(ByVal value As IndividualPremiumDetails)
            objCVIndividualPremium = value
        End Set
    End Property

    <DataMemberAttribute()> _
    Public Property PolicyPremiumDetails() As PolicyPremiumDetails
        Get
            Return objCVPolicyPremium
        End Get
        Set(ByVal value As PolicyPremiumDetails)
            objCVPolicyPremium = value
        End Set
    End Property

    <DataMemberAttribute()> _
    Public Property BlockId() As Integer
        Get
            Return intBlockId
        End Get
        Set(ByVal value As Integer)
            intBlockId = value
        End Set
    End Property

    <DataMemberAttribute()> _
    Public Property IsOptinalServiceRunsIndependent() As Boolean
        Get
            Return boolCVOptionalServiceRunsIndenpendent
        End Get
        Set(ByVal value As Boolean)
            boolCVOptionalServiceRunsIndenpendent = value
        End Set
    End Property

    ''' <summary>
    ''' The property and field names are crossed here: the boolean-prefixed name belongs to the
    ''' property, so it is the one that appears on the wire.
    ''' </summary>
    <DataMemberAttribute()> _
   Public Property blnFirstTimePageLoadAfterFetch() As Boolean
        Get
            Return IsFirstTimePageLoadAfterFetch
        End Get
        Set(ByVal value As Boolean)
            IsFirstTimePageLoadAfterFetch = value
        End Set
    End Property

    <DataMemberAttribute()> _
    Public Property IsSaveOnWarning() As Boolean
        Get
            Return blnCVIsSaveOnWarning
        End Get
        Set(ByVal value As Boolean)
            blnCVIsSaveOnWarning = value
        End Set
    End Property

    <DataMemberAttribute()> _
    Public Property ReferenceNumber() As String
        Get
            Return strReferenceNumber
        End Get
        Set(ByVal value As String)
            strReferenceNumber = value
        End Set
    End Property

    <DataMemberAttribute()> _
    Public Property ModeOfOperation() As String
        Get
            Return strModeOfOperation
        End Get
        Set(ByVal value As String)
            strModeOfOperation = value
        End Set
    End Property

    <DataMemberAttribute()> _
    Public Property WorkSheetRequired() As Boolean
        Get
            Return boolCVWorkSheetRequired
        End Get
        Set(ByVal value As Boolean)
            boolCVWorkSheetRequired = value
        End Set
    End Property

    <DataMemberAttribute()> _
    Public Property IsNewProposalFetch() As Boolean
        Get
            Return boolCVIsNewProposalFetch
        End Get
        Set(ByVal value As Boolean)
            boolCVIsNewProposalFetch = value
        End Set
    End Property

    <DataMemberAttribute()> _
  Public Property UserRole() As String
        Get
            Return strCVUserRole
        End Get
        Set(ByVal value As String)
            strCVUserRole = value
        End Set
    End Property

    <DataMember()> _
           Public Property NextButtonLogicRequired() As Boolean
        Get
            Return boolCVNextButtonLogicRequired
        End Get
        Set(ByVal value As Boolean)
            boolCVNextButtonLogicRequired = value
        End Set
    End Property

    <DataMemberAttribute()> _
    Public Property TransactionLockId() As String
        Get
            Return strTransactionLockId
        End Get
        Set(ByVal value As String)
            strTransactionLockId = value
        End Set
    End Property

    <DataMemberAttribute()> _
    Public Property TransactionId() As String
        Get
            Return strTransactionId
        End Get
        Set(ByVal value As String)
            strTransactionId = value
        End Set
    End Property

    <DataMemberAttribute()> _
    Public Property TransactionTime() As String
        Get
            Return strTransactionTime
        End Get
        Set(ByVal value As String)
            strTransactionTime = value
        End Set
    End Property

    <DataMemberAttribute()> _
    Public Property AuthToken() As String
        Get
            Return strAuthToken
        End Get
        Set(ByVal value As String)
            strAuthToken = value
        End Set
    End Property

    <DataMemberAttribute()> _
    Public Property ServiceContext() As String
        Get
            Return strServiceContext
        End Get
        Set(ByVal value As String)
            strServiceContext = value
        End Set
    End Property


End Class

''' <summary>
''' The caller provides a SourceType and a UserID, held here together with a token and a method name.
''' </summary>
Public Structure Context
    ''' <summary>
    ''' Being a Structure, a Context is copied on assignment and when passed ByVal, so each holder
    ''' gets its own copy. Because the properties are read-only, those copies cannot drift apart
    ''' after construction.
    ''' </summary>
    Private strSourceType As String
    Private strUserID As String
    Private strTokenID As String
    Private strMethodName As String
    Public ReadOnly Property SourceType() As String
        Get
            Return strSourceType
        End Get
    End Property
    Public ReadOnly Property UserID() As String
        Get
            Return strUserID
        End Get
    End Property

    Public ReadOnly Property TokenID() As String
        Get
            Return strTokenID
        End Get
    End Property

    Public ReadOnly Property MethodName() As String
        Get
            Return strMethodName
        End Get
    End Property

    ''' <summary>
    ''' This constructor is the only way to fill the four values. A Context created through the
    ''' structure's implicit parameterless form keeps SourceType, UserID, TokenID and MethodName as
    ''' Nothing for its whole life.
    ''' </summary>
    Sub New(ByVal SourceType As String, ByVal UserID As String, ByVal TokenID As String, ByVal MethodName As String)
        strSourceType = SourceType
        strUserID = UserID
        strTokenID = TokenID
        strMethodName = MethodName
    End Sub

End Structure


''' <summary>
''' Carries a transaction identifier, an error text and a logged flag, all fixed at construction. A
''' default instance has HasLogged False with Nothing in both strings, which cannot be told apart
''' from a constructed result given those same three values.
''' </summary>
Public Structure LogTransactionResult
    Private strTransactionID As String
    Private strErrorText As String
    Private bHasLogged As Boolean

    Public ReadOnly Property TransactionID() As String
        Get
            Return strTransactionID
        End Get
    End Property

    Public ReadOnly Property ErrorText() As String
        Get
            Return strErrorText
        End Get
    End Property

    Public ReadOnly Property HasLogged() As Boolean
        Get
            Return bHasLogged
        End Get
    End Property

    ''' <summary>
    ''' Arguments are stored exactly as given, with no checks. Keeping HasLog and ErrTxt consistent,
    ''' for example not pairing HasLog True with a non-empty ErrTxt, is left to the caller, and
    ''' readers should test HasLogged rather than infer success from ErrorText.
    ''' </summary>
    Sub New(ByVal TransID As String, ByVal ErrTxt As String, ByVal HasLog As Boolean)
        strTransactionID = TransID
        strErrorText = ErrTxt
        bHasLogged = HasLog
    End Sub

End Structure
