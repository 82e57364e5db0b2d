' Declares serializable data-transfer types that carry quotation details, proposal summaries,
' per-block premium figures and list-of-values lookup data across a data-contract boundary. Each
' type only stores values: every member is a property over a private field, with no calculation,
' validation or state shared between instances, so an object can be filled in any order.
' clsQuotationDTLS is the only type whose setters normalise input, turning Nothing into "" or "0"
' depending on the field. clsQuotationDTLS and clsProposalData are the only types that fix their
' member order explicitly. LOVDetails holds parallel arrays that tie a lookup to input and output
' nodes, and the remaining LOV classes are simple two-string records.
Imports System.Runtime.Serialization
#Region "GeneralComments"
''' <summary>
''' Purpose       :   This cls file includes the declaration & difinition of common data objects.
''' </summary>
#End Region
''' <summary>
''' Both attributes are applied. DataContractSerializer reads the DataMember properties and so goes
''' through the setters below. Formatters driven by Serializable copy the private fields directly,
''' bypassing the setters' null handling.
''' </summary>
<Serializable()> _
<DataContract()> _
Public Class clsQuotationDTLS
    ''' <summary>
    ''' Every backing field starts as "", yet most setters below replace Nothing with "0". A
    ''' property that was never assigned therefore reads "" while one assigned Nothing reads "0".
    ''' For example, REGISTRATION_NUMBER on a new object returns "", but after REGISTRATION_NUMBER =
    ''' Nothing it returns "0". DataContractSerializer creates instances without running
    ''' constructors or field initialisers, so a member absent from an incoming message leaves its
    ''' field Nothing.
    ''' </summary>
    Private strCVPRODUCT_NAME As String = ""
    Private strCVPROPOSER_NAME As String = ""
    Private strCVPROPOSER_ADDRESS As String = ""
    Private strCVREGISTRATION_ZONE As String = ""
    Private strCVMODEL As String = ""
    Private strCVMFG_YEAR As String = ""
    Private strCVCOVERNOTE_NO As String = ""
    Private strCVCOVERNOTE_TYPE As String = ""
    Private strCVMANUAL_COVERNOTE_NO As String = ""
    Private strCVREGISTRATION_NUMBER As String = ""
    Private strCVVEHICLE_MAKE As String = ""
    Private strCVCHASSIS_NUMBER As String = ""
    Private strCVENGINE_NUMBER As String = ""
    Private strCVPolicyNumber As String = ""
    ''' <summary>
    ''' IDV and premium amounts are held as text, and nothing here parses or checks them. A value
    ''' such as "abc" or "" is stored as given, so callers must convert it before doing arithmetic.
    ''' </summary>
    Private strCVVEHICLE_IDV As String = ""
    Private strCVELECTRICAL As String = ""
    Private strCVNONELECTRICAL As String = ""
    Private strCVTRAILERS As String = ""
    Private strCVCNG_UNIT As String = ""
    Private strCVLPG_UNIT As String = ""
    Private strCVTOTAL_IDV As String = ""
    Private strCVNET_PREMIUM As String = ""
    Private strCVSERVICE_TAX As String = ""
    Private strCVEDUCATION_CESS As String = ""
    Private strCVQUOTATION_NUMBER As String = ""
    ''' <summary>
    ''' This field backs QUOTATION_DATE. Its name differs from the property, but only the property
    ''' name appears in data-contract output.
    ''' </summary>
    Private strCVREFERENCE_QUOTATION_DATE As String = ""
    Private strCVRTO_LOCATION As String = ""
    Private strCVBASIC_PREMIUM_ON_VEHICLE_A As String = ""
    Private strCVBASIC_THIRD_PARTY_LIABILITY_B1 As String = ""
    Private strCVPAID_DRIVER_ENDT_IMT_28_B2 As String = ""
    Private strCVPA_COVER_FOR_OWNER_DRIVER_OF As String = ""
    Private strCVTOTAL_PACKAGE_PREMIUM_AB As String = ""
    Private strCVTOTAL_LIABILITY_PREMIUM As String = ""
    Private strCVTOTAL_PREMIUM_PAYABLE As String = ""

    ''' <summary>
    ''' Order values run from 0 to 33 without gaps, in the same sequence as the properties.
    ''' DataContractSerializer writes elements in this order and does not bind elements that arrive
    ''' out of sequence. A new member needs an Order that leaves the existing positions unchanged
    ''' for clients already built against this contract.
    ''' </summary>
    <DataMember(order:=0)> _
    Public Property PRODUCT_NAME() As String
        Get
            Return Me.strCVPRODUCT_NAME
        End Get
        Set(ByVal Value As String)
            Me.strCVPRODUCT_NAME = Value
            ' IsNothing is true only for Nothing, so an empty string passes through unchanged. A
            ' null value is replaced here with "", as it is for the other descriptive text fields
            ' above MANUAL_COVERNOTE_NO.
            If IsNothing(Me.strCVPRODUCT_NAME) Then Me.strCVPRODUCT_NAME = ""
        End Set
    End Property

    <DataMember(order:=1)> _
    Public Property PROPOSER_NAME() As String
        Get
            Return Me.strCVPROPOSER_NAME
        End Get
        Set(ByVal Value As String)
            Me.strCVPROPOSER_NAME = Value
            If IsNothing(Me.strCVPROPOSER_NAME) Then Me.strCVPROPOSER_NAME = ""
        End Set
    End Property
    <DataMember(order:=2)> _
    Public Property PROPOSER_ADDRESS() As String
        Get
            Return Me.strCVPROPOSER_ADDRESS
        End Get
        Set(ByVal Value As String)
            Me.strCVPROPOSER_ADDRESS = Value
            If IsNothing(Me.strCVPROPOSER_ADDRESS) Then Me.strCVPROPOSER_ADDRESS = ""
        End Set
    End Property
    <DataMember(order:=3)> _
    Public Property REGISTRATION_ZONE() As String
        Get
            Return Me.strCVREGISTRATION_ZONE
        End Get
        Set(ByVal Value As String)
            Me.strCVREGISTRATION_ZONE = Value
            If IsNothing(Me.strCVREGISTRATION_ZONE) Then Me.strCVREGISTRATION_ZONE = ""
        End Set
    End Property
    <DataMember(order:=4)> _
    Public Property MODEL() As String
        Get
            Return Me.strCVMODEL
        End Get
        Set(ByVal Value As String)
            Me.strCVMODEL = Value
            If IsNothing(Me.strCVMODEL) Then Me.strCVMODEL = ""
        End Set
    End Property
    <DataMember(order:=5)> _
    Public Property MFG_YEAR() As String
        Get
            Return Me.strCVMFG_YEAR
        End Get
        Set(ByVal Value As String)
            Me.strCVMFG_YEAR = Value
            If IsNothing(Me.strCVMFG_YEAR) Then Me.strCVMFG_YEAR = ""
        End Set
    End Property
    <DataMember(order:=6)> _
    Public Property COVERNOTE_NO() As String
        Get
            Return Me.strCVCOVERNOTE_NO
        End Get
        Set(ByVal Value As String)
            Me.strCVCOVERNOTE_NO = Value
            If IsNothing(Me.strCVCOVERNOTE_NO) Then Me.strCVCOVERNOTE_NO = ""
        End Set
    End Property
    <DataMember(order:=7)> _
    Public Property COVERNOTE_TYPE() As String
        Get
            Return Me.strCVCOVERNOTE_TYPE
        End Get
        Set(ByVal Value As String)
            Me.strCVCOVERNOTE_TYPE = Value
            If IsNothing(Me.strCVCOVERNOTE_TYPE) Then Me.strCVCOVERNOTE_TYPE = ""
        End Set
    End Property
    <DataMember(order:=8)> _
    Public Property MANUAL_COVERNOTE_NO() As String
        Get
            Return Me.strCVMANUAL_COVERNOTE_NO
        End Get
        Set(ByVal Value As String)
            Me.strCVMANUAL_COVERNOTE_NO = Value
            ' From MANUAL_COVERNOTE_NO onward the null default switches to "0", apart from
            ' VEHICLE_MAKE and QUOTATION_DATE. A caller testing whether a value was supplied must
            ' check for "0" on these fields but for "" on the descriptive fields above.
            If IsNothing(Me.strCVMANUAL_COVERNOTE_NO) Then Me.strCVMANUAL_COVERNOTE_NO = "0"
        End Set
    End Property
    <DataMember(order:=9)> _
    Public Property REGISTRATION_NUMBER() As String
        Get
            Return Me.strCVREGISTRATION_NUMBER
        End Get
        Set(ByVal Value As String)
            Me.strCVREGISTRATION_NUMBER = Value
            If IsNothing(Me.strCVREGISTRATION_NUMBER) Then Me.strCVREGISTRATION_NUMBER = "0"
        End Set
    End Property

    <DataMember(order:=10)> _
    Public Property VEHICLE_MAKE() As String
        Get
            Return Me.strCVVEHICLE_MAKE
        End Get
        Set(ByVal Value As String)
            Me.strCVVEHICLE_MAKE = Value
            ' Unlike its numbered neighbours, VEHICLE_MAKE falls back to "" when given Nothing.
            If IsNothing(Me.strCVVEHICLE_MAKE) Then Me.strCVVEHICLE_MAKE = ""
        End Set
    End Property
    <DataMember(order:=11)> _
    Public Property CHASSIS_NUMBER() As String
        Get
            Return Me.strCVCHASSIS_NUMBER
        End Get
        Set(ByVal Value As String)
            Me.strCVCHASSIS_NUMBER = Value
            If IsNothing(Me.strCVCHASSIS_NUMBER) Then Me.strCVCHASSIS_NUMBER = "0"
        End Set
    End Property
    <DataMember(order:=12)> _
    Public Property ENGINE_NUMBER() As String
        Get
            Return Me.strCVENGINE_NUMBER
        End Get
        Set(ByVal Value As String)
            Me.strCVENGINE_NUMBER = Value
            If IsNothing(Me.strCVENGINE_NUMBER) Then Me.strCVENGINE_NUMBER = "0"
        End Set
    End Property
    ''' <summary>
    ''' The wire name is POLICY_NO, taken from the property rather than from strCVPolicyNumber.
    ''' Renaming the property changes the data contract, while renaming the field only affects
    ''' Serializable-based formatting.
    ''' </summary>
    <DataMember(order:=13)> _
    Public Property POLICY_NO() As String
        Get
            Return Me.strCVPolicyNumber
        End Get
        Set(ByVal Value As String)
            Me.strCVPolicyNumber = Value
            If IsNothing(Me.strCVPolicyNumber) Then Me.strCVPolicyNumber = "0"
        End Set
    End Property
    ''' <summary>
    ''' VEHICLE_IDV and the add-on values after it are stored independently. Setting any of them
    ''' leaves TOTAL_IDV unchanged.
    ''' </summary>
    <DataMember(order:=14)> _
    Public Property VEHICLE_IDV() As String
        Get
            Return Me.strCVVEHICLE_IDV
        End Get
        Set(ByVal Value As String)
            Me.strCVVEHICLE_IDV = Value
            If IsNothing(Me.strCVVEHICLE_IDV) Then Me.strCVVEHICLE_IDV = "0"
        End Set
    End Property
    <DataMember(order:=15)> _
    Public Property ELECTRICAL() As String
        Get
            Return Me.strCVELECTRICAL
        End Get
        Set(ByVal Value As String)
            Me.strCVELECTRICAL = Value
            If IsNothing(Me.strCVELECTRICAL) Then Me.strCVELECTRICAL = "0"
        End Set
    End Property
    <DataMember(order:=16)> _
    Public Property NONELECTRICAL() As String
        Get
            Return Me.strCVNONELECTRICAL
        End Get
        Set(ByVal Value As String)
            Me.strCVNONELECTRICAL = Value
            If IsNothing(Me.strCVNONELECTRICAL) Then Me.strCVNONELECTRICAL = "0"
        End Set
    End Property
    <DataMember(order:=17)> _
    Public Property TRAILERS() As String
        Get
            Return Me.strCVTRAILERS
        End Get
        Set(ByVal Value As String)
            Me.strCVTRAILERS = Value
            If IsNothing(Me.strCVTRAILERS) Then Me.strCVTRAILERS = "0"
        End Set
    End Property
    <DataMember(order:=18)> _
    Public Property CNG_UNIT() As String
        Get
            Return Me.strCVCNG_UNIT
        End Get
        Set(ByVal Value As String)
            Me.strCVCNG_UNIT = Value
            If IsNothing(Me.strCVCNG_UNIT) Then Me.strCVCNG_UNIT = "0"
        End Set
    End Property

    <DataMember(order:=19)> _
    Public Property LPG_UNIT() As String
        Get
            Return Me.strCVLPG_UNIT
        End Get
        Set(ByVal Value As String)
            Me.strCVLPG_UNIT = Value
            If IsNothing(Me.strCVLPG_UNIT) Then Me.strCVLPG_UNIT = "0"
        End Set
    End Property


    <DataMember(order:=20)> _
    Public Property TOTAL_IDV() As String
        Get
            Return Me.strCVTOTAL_IDV
        End Get
        Set(ByVal Value As String)
            Me.strCVTOTAL_IDV = Value
            If IsNothing(Me.strCVTOTAL_IDV) Then Me.strCVTOTAL_IDV = "0"
        End Set
    End Property
    <DataMember(order:=21)> _
    Public Property NET_PREMIUM() As String
        Get
            Return Me.strCVNET_PREMIUM
        End Get
        Set(ByVal Value As String)
            Me.strCVNET_PREMIUM = Value
            If IsNothing(Me.strCVNET_PREMIUM) Then Me.strCVNET_PREMIUM = "0"
        End Set
    End Property
    <DataMember(order:=22)> _
    Public Property SERVICE_TAX() As String
        Get
            Return Me.strCVSERVICE_TAX
        End Get
        Set(ByVal Value As String)
            Me.strCVSERVICE_TAX = Value
            If IsNothing(Me.strCVSERVICE_TAX) Then Me.strCVSERVICE_TAX = "0"
        End Set
    End Property
    <DataMember(order:=23)> _
    Public Property EDUCATION_CESS() As String
        Get
            Return Me.strCVEDUCATION_CESS
        End Get
        Set(ByVal Value As String)
            Me.strCVEDUCATION_CESS = Value
            If IsNothing(Me.strCVEDUCATION_CESS) Then Me.strCVEDUCATION_CESS = "0"
        End Set
    End Property
    <DataMember(order:=24)> _
    Public Property QUOTATION_NUMBER() As String
        Get
            Return Me.strCVQUOTATION_NUMBER
        End Get
        Set(ByVal Value As String)
            Me.strCVQUOTATION_NUMBER = Value
            If IsNothing(Me.strCVQUOTATION_NUMBER) Then Me.strCVQUOTATION_NUMBER = "0"
        End Set
    End Property

    ''' <summary>
    ''' QUOTATION_DATE falls back to "" when given Nothing, whereas QUOTATION_NUMBER just above
    ''' falls back to "0".
    ''' </summary>
    <DataMember(order:=25)> _
    Public Property QUOTATION_DATE() As String
        Get
            Return Me.strCVREFERENCE_QUOTATION_DATE
        End Get
        Set(ByVal Value As String)
            Me.strCVREFERENCE_QUOTATION_DATE = Value
            If IsNothing(Me.strCVREFERENCE_QUOTATION_DATE) Then Me.strCVREFERENCE_QUOTATION_DATE = ""
        End Set
    End Property

    <DataMember(order:=26)> _
    Public Property RTO_LOCATION() As String
        Get
            Return Me.strCVRTO_LOCATION
        End Get
        Set(ByVal Value As String)
            Me.strCVRTO_LOCATION = Value
            If IsNothing(Me.strCVRTO_LOCATION) Then Me.strCVRTO_LOCATION = "0"
        End Set
    End Property
    ''' <summary>
    ''' The premium breakdown fields and their totals are separate strings with no link between
    ''' them.
    ''' </summary>
    <DataMember(order:=27)> _
    Public Property BASIC_PREMIUM_ON_VEHICLE_A() As String
        Get
            Return Me.strCVBASIC_PREMIUM_ON_VEHICLE_A
        End Get
        Set(ByVal Value As String)
            Me.strCVBASIC_PREMIUM_ON_VEHICLE_A = Value
            If IsNothing(Me.strCVBASIC_PREMIUM_ON_VEHICLE_A) Then Me.strCVBASIC_PREMIUM_ON_VEHICLE_A = "0"
        End Set
    End Property
    <DataMember(order:=28)> _
    Public Property BASIC_THIRD_PARTY_LIABILITY_B1() As String
        Get
            Return Me.strCVBASIC_THIRD_PARTY_LIABILITY_B1
        End Get
        Set(ByVal Value As String)
            Me.strCVBASIC_THIRD_PARTY_LIABILITY_B1 = Value
            If IsNothing(Me.strCVBASIC_THIRD_PARTY_LIABILITY_B1) Then Me.strCVBASIC_THIRD_PARTY_LIABILITY_B1 = "0"
        End Set
    End Property
    <DataMember(order:=29)> _
    Public Property PAID_DRIVER_ENDT_IMT_28_B2() As String
        Get
            Return Me.strCVPAID_DRIVER_ENDT_IMT_28_B2
        End Get
        Set(ByVal Value As String)
            Me.strCVPAID_DRIVER_ENDT_IMT_28_B2 = Value
            If IsNothing(Me.strCVPAID_DRIVER_ENDT_IMT_28_B2) Then Me.strCVPAID_DRIVER_ENDT_IMT_28_B2 = "0"
        End Set
    End Property
    <DataMember(order:=30)> _
    Public Property PA_COVER_FOR_OWNER_DRIVER_OF() As String
        Get
            Return Me.strCVPA_COVER_FOR_OWNER_DRIVER_OF
        End Get
        Set(ByVal Value As String)
            Me.strCVPA_COVER_FOR_OWNER_DRIVER_OF = Value
            If IsNothing(Me.strCVPA_COVER_FOR_OWNER_DRIVER_OF) Then Me.strCVPA_COVER_FOR_OWNER_DRIVER_OF = "0"
        End Set
    End Property
    ''' <summary>
    ''' Totals are stored, not derived. Assigning "1000" to BASIC_PREMIUM_ON_VEHICLE_A and "500" to
    ''' BASIC_THIRD_PARTY_LIABILITY_B1 leaves TOTAL_PACKAGE_PREMIUM_AB at whatever it held before,
    ''' so the producer must supply the sums itself.
    ''' </summary>
    <DataMember(order:=31)> _
    Public Property TOTAL_PACKAGE_PREMIUM_AB() As String
        Get
            Return Me.strCVTOTAL_PACKAGE_PREMIUM_AB
        End Get
        Set(ByVal Value As String)
            Me.strCVTOTAL_PACKAGE_PREMIUM_AB = Value
            If IsNothing(Me.strCVTOTAL_PACKAGE_PREMIUM_AB) Then Me.strCVTOTAL_PACKAGE_PREMIUM_AB = "0"
        End Set
    End Property
    <DataMember(order:=32)> _
    Public Property TOTAL_LIABILITY_PREMIUM() As String
        Get
            Return Me.strCVTOTAL_LIABILITY_PREMIUM
        End Get
        Set(ByVal Value As String)
            Me.strCVTOTAL_LIABILITY_PREMIUM = Value
            If IsNothing(Me.strCVTOTAL_LIABILITY_PREMIUM) Then Me.strCVTOTAL_LIABILITY_PREMIUM = "0"
        End Set
    End Property
    ''' <summary>
    ''' TOTAL_PREMIUM_PAYABLE is the last member at Order 33. A new member appended after it would
    ''' take Order 34 to keep the earlier positions intact.
    ''' </summary>
    <DataMember(order:=33)> _
    Public Property TOTAL_PREMIUM_PAYABLE() As String
        Get
            Return Me.strCVTOTAL_PREMIUM_PAYABLE
        End Get
        Set(ByVal Value As String)
            Me.strCVTOTAL_PREMIUM_PAYABLE = Value
            If IsNothing(Me.strCVTOTAL_PREMIUM_PAYABLE) Then Me.strCVTOTAL_PREMIUM_PAYABLE = "0"
        End Set
    End Property

End Class

''' <summary>
''' The setters in this class store whatever they receive, including Nothing. Unlike
''' clsQuotationDTLS, a property assigned Nothing reads back Nothing even though each field starts
''' as "".
''' </summary>
<Serializable()> _
<DataContract()> _
Public Class clsProposalData

    Private strCVProposalNo As String = ""
    Private strCVProposalDate As String = ""
    Private strCVCustomerName As String = ""
    Private strCVPolicyNo As String = ""
    Private strCVCoverNote As String = ""

    ''' <summary>
    ''' Order starts at 1 here rather than 0. Only relative order matters to the serializer, so the
    ''' members are written as ProposalNo, ProposalDate, CustomerName, PolicyNo, CoverNote.
    ''' </summary>
    <DataMember(order:=1)> _
    Public Property ProposalNo() As String
        Get
            Return Me.strCVProposalNo
        End Get
        Set(ByVal Value As String)
            Me.strCVProposalNo = Value
        End Set
    End Property

    <DataMember(order:=2)> _
  Public Property ProposalDate() As String
        Get
            Return Me.strCVProposalDate
        End Get
        Set(ByVal Value As String)
            Me.strCVProposalDate = Value
        End Set
    End Property

    <DataMember(order:=3)> _
 Public Property CustomerName() As String
        Get
            Return Me.strCVCustomerName
        End Get
        Set(ByVal Value As String)
            Me.strCVCustomerName = Value
        End Set
    End Property

    <DataMember(order:=4)> _
 Public Property PolicyNo() As String
        Get
            Return Me.strCVPolicyNo
        End Get
        Set(ByVal Value As String)
            Me.strCVPolicyNo = Value
        End Set
    End Property

    <DataMember(order:=5)> _
    Public Property CoverNote() As String
        Get
            Return Me.strCVCoverNote
        End Get
        Set(ByVal Value As String)
            Me.strCVCoverNote = Value
        End Set
    End Property
End Class

''' <summary>
''' Holds numeric premium figures for one section and block pair. No DataMember has an Order, so
''' DataContractSerializer writes the members alphabetically: BasicPremium, BlockID, CurrencyCode,
''' ExchangeRate, NetPremium, SectionID, TotalSI.
''' </summary>
<Serializable()> _
<DataContract()> _
Public Class IndividualPremiumDetails
    ''' <summary>
    ''' Fields declared with Dim inside a class are Private. The numeric fields start at 0 and
    ''' CurrencyCode starts as Nothing, so a freshly built object reports an ExchangeRate of 0.
    ''' Nothing here converts or scales amounts by that rate.
    ''' </summary>
    Dim NUM_BLOCK_BASIC_PREMIUM As Double
    Dim NUM_BLOCK_NET_PREMIUM As Double
    Dim NUM_BLOCK_TOTAL_SI As Double
    Dim TXT_CURRENCYCODE As String
    Dim NUM_EXCHANGE_RATE As Double
    ''' <summary>
    ''' Declares both Integer identifiers in one statement. Each defaults to 0, which cannot be told
    ''' apart from an explicitly assigned 0.
    ''' </summary>
    Dim Section_ID, Block_ID As Integer

    ''' <summary>
    ''' BasicPremium, NetPremium and TotalSI are independent values, and setting one never adjusts
    ''' another.
    ''' </summary>
    <DataMember()> _
    Public Property BasicPremium() As Double
        Get
            Return NUM_BLOCK_BASIC_PREMIUM
        End Get
        Set(ByVal Value As Double)
            NUM_BLOCK_BASIC_PREMIUM = Value
        End Set
    End Property

    <DataMember()> _
    Public Property NetPremium() As Double
        Get
            Return NUM_BLOCK_NET_PREMIUM
        End Get
        Set(ByVal Value As Double)
            NUM_BLOCK_NET_PREMIUM = Value
        End Set
    End Property

    <DataMember()> _
    Public Property TotalSI() As Double
        Get
            Return NUM_BLOCK_TOTAL_SI
        End Get
        Set(ByVal Value As Double)
            NUM_BLOCK_TOTAL_SI = Value
        End Set
    End Property

    <DataMember()> _
    Public Property CurrencyCode() As String
        Get
            Return TXT_CURRENCYCODE
        End Get
        Set(ByVal Value As String)
            TXT_CURRENCYCODE = Value
        End Set
    End Property

    <DataMember()> _
    Public Property ExchangeRate() As Double
        Get
            Return NUM_EXCHANGE_RATE
        End Get
        Set(ByVal Value As Double)
            NUM_EXCHANGE_RATE = Value
        End Set
    End Property
    <DataMember()> _
    Public Property SectionID() As Integer
        Get
            Return Section_ID
        End Get
        Set(ByVal Value As Integer)
            Section_ID = Value
        End Set
    End Property
    <DataMember()> _
    Public Property BlockID() As Integer
        Get
            Return Block_ID
        End Get
        Set(ByVal Value As Integer)
            Block_ID = Value
        End Set
    End Property
End Class

#Region "LOV Type Variable declarations & definitions"
''' <summary>
''' Carries the description of a list-of-values lookup: identifying strings, a service property and
''' method name as plain text, and several arrays of names, indexes and captions. Nothing here
''' checks that related arrays have equal length. Position i in one array matches position i in
''' another only if the producer kept them aligned.
''' </summary>
<Serializable()> _
<DataContract()> _
Public Class LOVDetails
    Private strCVLOVIndex As String
    Private strCVNodeIndex As String
    ''' <summary>
    ''' NodeName is the only scalar field given an initial ""; LOVIndex, NodeIndex and the service
    ''' names start as Nothing.
    ''' </summary>
    Private strCVNodeName As String = ""
    ''' <summary>
    ''' NodeMandatory is a Boolean despite the field's prefix and defaults to False until assigned.
    ''' </summary>
    Private intCVNodeMandatory As Boolean
    Private strCVServicePropName As String
    Private strCVServiceMethodName As String
    ''' <summary>
    ''' Every array field starts as Nothing rather than empty. Readers must check for Nothing before
    ''' taking Length or looping.
    ''' </summary>
    Private arrCVInputNodeIndexes() As String
    Private arrCVInputNodeNames() As String
    Private arrCVInputParameterNames() As String
    Private arrCVIPParamsServicePropNames() As String
    Private arrCVOutputCaptions() As String
    Private arrCVOutputNodeIndexesAssociatedWithCtrls() As String
    Private arrCVOutputNodeNamesAssociatedWithCtrls() As String
    Private arrCVOPParamsServicePropNames() As String
    ''' <summary>
    ''' This is the only integer array; the other array fields hold strings.
    ''' </summary>
    Private arrCVOPParamsServicePropIndexes() As Integer
    Private arrCVSearchParameterNames() As String

    ''' <summary>
    ''' No member has an Order, so DataContractSerializer emits these properties in alphabetical
    ''' order rather than declaration order.
    ''' </summary>
    <DataMember()> _
    Public Property LOVIndex() As String
        Get
            Return Me.strCVLOVIndex
        End Get
        Set(ByVal Value As String)
            Me.strCVLOVIndex = Value
        End Set
    End Property

    <DataMember()> _
    Public Property NodeIndex() As String
        Get
            Return Me.strCVNodeIndex
        End Get
        Set(ByVal Value As String)
            Me.strCVNodeIndex = Value
        End Set
    End Property

    <DataMember()> _
    Public Property NodeName() As String
        Get
            Return Me.strCVNodeName
        End Get
        Set(ByVal Value As String)
            Me.strCVNodeName = Value
        End Set
    End Property

    <DataMember()> _
    Public Property NodeMandatory() As Boolean
        Get
            Return Me.intCVNodeMandatory
        End Get
        Set(ByVal Value As Boolean)
            Me.intCVNodeMandatory = Value
        End Set
    End Property


    <DataMember()> _
    Public Property ServicePropertyName() As String
        Get
            Return Me.strCVServicePropName
        End Get
        Set(ByVal Value As String)
            Me.strCVServicePropName = Value
        End Set
    End Property
    <DataMember()> _
    Public Property ServiceMethodName() As String
        Get
            Return Me.strCVServiceMethodName
        End Get
        Set(ByVal Value As String)
            Me.strCVServiceMethodName = Value
        End Set
    End Property
    <DataMember()> _
    Public Property InputNodeIndexes() As String()
        Get
            ' The getter returns the stored array itself. Element changes made by a caller are
            ' visible through this object and through any other holder of the same array.
            Return Me.arrCVInputNodeIndexes
        End Get
        Set(ByVal Value As String())
            Me.arrCVInputNodeIndexes = Value
        End Set
    End Property
    <DataMember()> _
    Public Property InputNodeNames() As String()
        Get
            Return Me.arrCVInputNodeNames
        End Get
        Set(ByVal Value As String())
            Me.arrCVInputNodeNames = Value
        End Set
    End Property
    <DataMember()> _
    Public Property InputParameterNames() As String()
        Get
            Return Me.arrCVInputParameterNames
        End Get
        Set(ByVal Value As String())
            Me.arrCVInputParameterNames = Value
        End Set
    End Property
    <DataMember()> _
    Public Property IPParamsServicePropNames() As String()
        Get
            Return Me.arrCVIPParamsServicePropNames
        End Get
        Set(ByVal Value As String())
            Me.arrCVIPParamsServicePropNames = Value
        End Set
    End Property
    <DataMember()> _
    Public Property OutputCaptions() As String()
        Get
            Return Me.arrCVOutputCaptions
        End Get
        Set(ByVal Value As String())
            Me.arrCVOutputCaptions = Value
        End Set
    End Property


    <DataMember()> _
    Public Property OutputNodeIndexesAssociatedWithCtrls() As String()
        Get
            Return Me.arrCVOutputNodeIndexesAssociatedWithCtrls
        End Get
        Set(ByVal Value As String())
            Me.arrCVOutputNodeIndexesAssociatedWithCtrls = Value
        End Set
    End Property

    <DataMember()> _
    Public Property OutputNodeNamesAssociatedWithCtrls() As String()
        Get
            Return Me.arrCVOutputNodeNamesAssociatedWithCtrls
        End Get
        Set(ByVal Value As String())
            Me.arrCVOutputNodeNamesAssociatedWithCtrls = Value
        End Set
    End Property

    <DataMember()> _
    Public Property OPParamsServicePropNames() As String()
        Get
            Return Me.arrCVOPParamsServicePropNames
        End Get
        Set(ByVal Value As String())
            Me.arrCVOPParamsServicePropNames = Value
        End Set
    End Property
    ''' <summary>
    ''' Element types differ between OPParamsServicePropNames (String) and
    ''' OPParamsServicePropIndexes (Integer), so any pairing between them is by position only.
    ''' </summary>
    <DataMember()> _
    Public Property OPParamsServicePropIndexes() As Integer()
        Get
            Return Me.arrCVOPParamsServicePropIndexes
        End Get
        Set(ByVal Value As Integer())
            Me.arrCVOPParamsServicePropIndexes = Value
        End Set
    End Property
    <DataMember()> _
    Public Property SearchParameterNames() As String()
        Get
            Return Me.arrCVSearchParameterNames
        End Get
        Set(ByVal Value As String())
            Me.arrCVSearchParameterNames = Value
        End Set
    End Property
End Class

''' <summary>
''' A code and name pair whose fields, unlike most other LOV classes, have no initialiser and so
''' start as Nothing.
''' </summary>
<Serializable()> _
<DataContract()> _
Public Class LOVTypeState
    Private strLVStateCode As String
    Private strLVStateName As String
    <DataMember()> _
    Public Property StateCode() As String
        Get
            Return Me.strLVStateCode
        End Get
        Set(ByVal Value As String)
            Me.strLVStateCode = Value
        End Set
    End Property

    <DataMember()> _
    Public Property StateName() As String
        Get
            Return Me.strLVStateName
        End Get
        Set(ByVal Value As String)
            Me.strLVStateName = Value
        End Set
    End Property
End Class

''' <summary>
''' Fields start as "", but the setters store Nothing unchanged, so the empty default only holds
''' until a caller assigns.
''' </summary>
<Serializable()> _
<DataContract()> _
Public Class LOVTypeCityDistrict
    Private strLVCityDistrictCode As String = ""
    Private strLVCityDistrictName As String = ""

    <DataMember()> _
    Public Property CityDistrictCode() As String
        Get
            Return Me.strLVCityDistrictCode
        End Get
        Set(ByVal Value As String)
            Me.strLVCityDistrictCode = Value
        End Set
    End Property

    <DataMember()> _
    Public Property CityDistrictName() As String
        Get
            Return Me.strLVCityDistrictName
        End Get
        Set(ByVal Value As String)
            Me.strLVCityDistrictName = Value
        End Set
    End Property
End Class

''' <summary>
''' Serialized as AreaVillageCode then AreaVillageName, alphabetical because no Order is given.
''' Assigned values, including Nothing, are kept as given.
''' </summary>
<Serializable()> _
<DataContract()> _
Public Class LOVTypeAreaVillage
    Private strLVAreaVillageCode As String = ""
    Private strLVAreaVillageName As String = ""

    <DataMember()> _
    Public Property AreaVillageCode() As String
        Get
            Return Me.strLVAreaVillageCode
        End Get
        Set(ByVal Value As String)
            Me.strLVAreaVillageCode = Value
        End Set
    End Property

    <DataMember()> _
    Public Property AreaVillageName() As String
        Get
            Return Me.strLVAreaVillageName
        End Get
        Set(ByVal Value As String)
            Me.strLVAreaVillageName = Value
        End Set
    End Property
End Class

''' <summary>
''' Both members are plain strings. A PIN code such as "0400" keeps its leading zero because it is
''' never converted to a number.
''' </summary>
<Serializable()> _
<DataContract()> _
Public Class LOVTypePIN
    Private strLVPinCode As String = ""
    Private strLVPinLocality As String = ""

    <DataMember()> _
    Public Property PinCode() As String
        Get
            Return Me.strLVPinCode
        End Get
        Set(ByVal Value As String)
            Me.strLVPinCode = Value
        End Set
    End Property

    <DataMember()> _
    Public Property PinLocality() As String
        Get
            Return Me.strLVPinLocality
        End Get
        Set(ByVal Value As String)
            Me.strLVPinLocality = Value
        End Set
    End Property
End Class


''' <summary>
''' A code and name record with "" defaults and setters that keep Nothing as given. It is written as
''' BankCode then BankName.
''' </summary>
<Serializable()> _
<DataContract()> _
Public Class LOVTypeBank
    Private strLVBankCode As String = ""
    Private strLVBankName As String = ""

    <DataMember()> _
    Public Property BankCode() As String
        Get
            Return Me.strLVBankCode
        End Get
        Set(ByVal Value As String)
            Me.strLVBankCode = Value
        End Set
    End Property

    <DataMember()> _
    Public Property BankName() As String
        Get
            Return Me.strLVBankName
        End Get
        Set(ByVal Value As String)
            Me.strLVBankName = Value
        End Set
    End Property
End Class

''' <summary>
''' A generic name and code pair whose fields start as Nothing, as in LOVTypeState. Without an
''' Order, DataContractSerializer writes LVCode before LVName, the reverse of declaration order.
''' </summary>
<Serializable()> _
<DataContract()> _
Public Class LOVType
    Private strLVName As String
    Private strLVCode As String
    <DataMember()> _
    Public Property LVName() As String
        Get
            Return Me.strLVName
        End Get
        Set(ByVal Value As String)
            Me.strLVName = Value
        End Set
    End Property

    <DataMember()> _
    Public Property LVCode() As String
        Get
            Return Me.strLVCode
        End Get
        Set(ByVal Value As String)
            Me.strLVCode = Value
        End Set
    End Property
End Class

''' <summary>
''' Written as CustomerCode then CustomerName, alphabetical because no Order is given. The fields
''' start as "", and the setters keep Nothing as given.
''' </summary>
<Serializable()> _
<DataContract()> _
Public Class LOVTypeCustomer
    Private strLVCustomerName As String = ""
    Private strLVCustomerCode As String = ""

    <DataMember()> _
    Public Property CustomerName() As String
        Get
            Return Me.strLVCustomerName
        End Get
        Set(ByVal Value As String)
            Me.strLVCustomerName = Value
        End Set
    End Property

    <DataMember()> _
    Public Property CustomerCode() As String
        Get
            Return Me.strLVCustomerCode
        End Get
        Set(ByVal Value As String)
            Me.strLVCustomerCode = Value
        End Set
    End Property
End Class
#End Region
