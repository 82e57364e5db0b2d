' Serializable data-contract containers for insurance premium figures and workflow progress, plus
' enums that the audit-log classes share. PolicyPremiumDetails wraps an array of
' IndividualPremiumDetails and derives aggregates from it. Sum totals one chosen numeric field
' across the array, and BlockIDs joins each item's BlockID into a comma list. Premium is a flat
' set of premium, tax and endorsement amounts and rates, each starting at 0. WorkFlowStateInfo
' carries three state strings and can fetch them for a workflow transaction through
' DbUtility.DataAccessClass, returning them inside a GeneralServiceResult.
Imports System.Web.HttpContext
<Serializable()> _
<System.Runtime.Serialization.DataContract()> _
Public Class PolicyPremiumDetails

    ''' <summary>
    ''' Backing array for IndividualPremiumDetailsArray. Sum and BlockIDs both iterate it directly,
    ''' so it must be assigned before either is called, otherwise reading Length throws
    ''' NullReferenceException.
    ''' </summary>
    Private arrPremium() As IndividualPremiumDetails
    ''' <summary>
    ''' Scratch string for BlockIDs. It is reset to an empty string at the start of every call, so
    ''' it only holds the last result.
    ''' </summary>
    Private strLVBlockIDs As String
    Private tempArr() As Integer

    ''' <summary>
    ''' Exposed as a data member so the array travels with the contract. The setter stores the
    ''' caller's array reference, so later changes to that array's elements show through here.
    ''' </summary>
    <System.Runtime.Serialization.DataMember()> _
    Public Property IndividualPremiumDetailsArray() As IndividualPremiumDetails()
        Get
            Return arrPremium
        End Get
        Set(ByVal Value As IndividualPremiumDetails())
            arrPremium = Value
        End Set
    End Property

    ''' <summary>
    ''' Adds up one field over every element, chosen by modeofSum: "BasicPremium", "NetPremium" or
    ''' "TotalSumInsured", which sums TotalSI. Any other string matches no case and returns 0, and
    ''' so does an empty array. For example, two items with NetPremium 1200.5 and 799.5 give 2000
    ''' when called with "NetPremium".
    ''' </summary>
    Public Function Sum(ByVal modeofSum As String) As Double
        Dim dblLVSum As Double = 0
        Dim intLVBasicIndex, intLVNetIndex, intLVSIIndex As Integer
        Select Case modeofSum
            Case "BasicPremium"
                ' A bound of Length - 1 means an empty array runs zero iterations. A Nothing
                ' element inside the array throws when its property is read.
                For intLVBasicIndex = 0 To arrPremium.Length - 1
                    dblLVSum = dblLVSum + arrPremium(intLVBasicIndex).BasicPremium
                Next
            Case "NetPremium"
                For intLVNetIndex = 0 To arrPremium.Length - 1
                    dblLVSum = dblLVSum + arrPremium(intLVNetIndex).NetPremium
                Next
            Case "TotalSumInsured"
                For intLVSIIndex = 0 To arrPremium.Length - 1
                    dblLVSum = dblLVSum + arrPremium(intLVSIIndex).TotalSI
                Next
        End Select
        Return dblLVSum
    End Function

    ''' <summary>
    ''' Builds a comma-separated list of each element's BlockID in array order, with no leading or
    ''' trailing comma. The first ID is written alone and each later one is prefixed with ",". For
    ''' BlockIDs 3, 7 and 9 the result is "3,7,9". An empty array yields an empty string, and
    ''' duplicate IDs are kept.
    ''' </summary>
    Public Function BlockIDs() As String
        strLVBlockIDs = ""
        Dim intLVIndex As Integer
        For intLVIndex = 0 To arrPremium.Length - 1
            If strLVBlockIDs = "" Then
                strLVBlockIDs = CStr(arrPremium(intLVIndex).BlockID)
            Else
                strLVBlockIDs = strLVBlockIDs & "," & CStr(arrPremium(intLVIndex).BlockID)
            End If
        Next
        Return strLVBlockIDs
    End Function

End Class

''' <summary>
''' Plain container of policy amounts and rates with no logic. Every field starts at 0, so an amount
''' that is never set reads as 0.
''' </summary>
<Serializable()> _
<System.Runtime.Serialization.DataContract()> _
Public Class Premium


    ''' <summary>
    ''' Each field backs the property of the same meaning below. The setters accept any Double,
    ''' including negatives, without validation.
    ''' </summary>
    Private dblCVTotalSI As Double = 0
    Private dblCVEndorsementSI As Double = 0
    Private dblCVBasicPremium As Double = 0
    Private dblCVNetPremium As Double = 0
    Private dblCVServiceTax As Double = 0
    Private dblCVStampDuty As Double = 0
    Private dblCVTotalPremium As Double = 0
    Private dblCVTerrorismPremium As Double = 0
    Private dblCVEndorsementPremium As Double = 0
    Private dblCVEndorsementServiceTax As Double = 0
    Private dblCVEndorsementStampDuty As Double = 0
    Private dblCVEndorsementERFAmount As Double = 0
    Private dblCVEndorsementTerrorismPremium As Double = 0
    Private dblCVERFAmount As Double = 0
    Private dblCVNetODPremium As Double = 0
    Private dblCVNetTPPremium As Double = 0
    Private dblCVODLoadingRate As Double = 0
    Private dblCVTPLoadingRate As Double = 0

    <System.Runtime.Serialization.DataMember()> _
    Public Property TotalSI() As Double
        Get
            Return dblCVTotalSI
        End Get
        Set(ByVal Value As Double)
            dblCVTotalSI = Value
        End Set
    End Property

    <System.Runtime.Serialization.DataMember()> _
    Public Property EndorsementSI() As Double
        Get
            Return dblCVEndorsementSI
        End Get
        Set(ByVal Value As Double)
            dblCVEndorsementSI = Value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property BasicPremium() As Double
        Get
            Return dblCVBasicPremium
        End Get
        Set(ByVal Value As Double)
            dblCVBasicPremium = Value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property NetPremium() As Double
        Get
            Return dblCVNetPremium
        End Get
        Set(ByVal Value As Double)
            dblCVNetPremium = Value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property ServiceTax() As Double
        Get
            Return dblCVServiceTax
        End Get
        Set(ByVal Value As Double)
            dblCVServiceTax = Value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property StampDuty() As Double
        Get
            Return dblCVStampDuty
        End Get
        Set(ByVal Value As Double)
            dblCVStampDuty = Value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property TotalPremium() As Double
        Get
            Return dblCVTotalPremium
        End Get
        Set(ByVal Value As Double)
            dblCVTotalPremium = Value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property TerrorismPremium() As Double
        Get
            Return dblCVTerrorismPremium
        End Get
        Set(ByVal Value As Double)
            dblCVTerrorismPremium = Value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property EndorsementPremium() As Double
        Get
            Return dblCVEndorsementPremium
        End Get
        Set(ByVal Value As Double)
            dblCVEndorsementPremium = Value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property EndorsementServiceTax() As Double
        Get
            Return dblCVEndorsementServiceTax
        End Get
        Set(ByVal Value As Double)
            dblCVEndorsementServiceTax = Value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property EndorsementStampDuty() As Double
        Get
            Return dblCVEndorsementStampDuty
        End Get
        Set(ByVal Value As Double)
            dblCVEndorsementStampDuty = Value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
   Public Property EndorsementERFAmount() As Double
        Get
            Return dblCVEndorsementERFAmount
        End Get
        Set(ByVal Value As Double)
            dblCVEndorsementERFAmount = Value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property EndorsementTerrorismPremium() As Double
        Get
            Return dblCVEndorsementTerrorismPremium
        End Get
        Set(ByVal Value As Double)
            dblCVEndorsementTerrorismPremium = Value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property ERFAmount() As Double
        Get
            Return dblCVERFAmount
        End Get
        Set(ByVal Value As Double)
            dblCVERFAmount = Value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property NetODPremium() As Double
        Get
            Return dblCVNetODPremium
        End Get
        Set(ByVal Value As Double)
            dblCVNetODPremium = Value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property NetTPPremium() As Double
        Get
            Return dblCVNetTPPremium
        End Get
        Set(ByVal Value As Double)
            dblCVNetTPPremium = Value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property ODLoadingRate() As Double
        Get
            Return dblCVODLoadingRate
        End Get
        Set(ByVal Value As Double)
            dblCVODLoadingRate = Value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property TPLoadingRate() As Double
        Get
            Return dblCVTPLoadingRate
        End Get
        Set(ByVal Value As Double)
            dblCVTPLoadingRate = Value
        End Set
    End Property

End Class
''' <summary>
''' Holds three workflow state strings, each starting as an empty string rather than Nothing. It
''' also offers a lookup that fills a fresh instance from the data layer.
''' </summary>
<Serializable()> _
<System.Runtime.Serialization.DataContractAttribute()> _
Public Class WorkFlowStateInfo

    Private strCVGetCompltedSates As String = ""
    Private strCVGetVisitedStates As String = ""
    Private strCVGetLastVisitedStates As String = ""

    <System.Runtime.Serialization.DataMember()> _
    Public Property GetCompltedSates() As String
        Get
            Return strCVGetCompltedSates
        End Get
        Set(ByVal Value As String)
            strCVGetCompltedSates = Value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property GetVisitedStates() As String
        Get
            Return strCVGetVisitedStates
        End Get
        Set(ByVal Value As String)
            strCVGetVisitedStates = Value
        End Set
    End Property
    <System.Runtime.Serialization.DataMember()> _
    Public Property GetLastVisitedState() As String
        Get
            Return strCVGetLastVisitedStates
        End Get
        Set(ByVal Value As String)
            strCVGetLastVisitedStates = Value
        End Set
    End Property
    ''' <summary>
    ''' Builds a new WorkFlowStateInfo instead of filling the current one, so the instance it is
    ''' called on is left unchanged. Callers read the result from
    ''' GeneralServiceResult.WorkFlowStateInfo. The same transaction ID goes to three separate
    ''' DataAccessClass calls, in the order completed, visited, last visited. An exception from any
    ''' of them propagates uncaught and no result is returned.
    ''' </summary>
    Public Function GetWorkFlowState(ByVal strLVWorkFlowTransID As String) As GeneralServiceResult
        Dim objLVWorkFlowStateInfo As New WorkFlowStateInfo
        Dim objLVGeneralServiceResult As New GeneralServiceResult
        Dim objLVDataAccessClass As New DbUtility.DataAccessClass
        objLVWorkFlowStateInfo.GetCompltedSates = objLVDataAccessClass.cfGetCompletedState(strLVWorkFlowTransID)
        objLVWorkFlowStateInfo.GetVisitedStates = objLVDataAccessClass.cfGetVisitedState(strLVWorkFlowTransID)
        objLVWorkFlowStateInfo.GetLastVisitedState = objLVDataAccessClass.cfGetLastVisitedState(strLVWorkFlowTransID)
        objLVGeneralServiceResult.WorkFlowStateInfo = objLVWorkFlowStateInfo
        Return objLVGeneralServiceResult
    End Function
End Class

''' <summary>
''' Module codes passed to GenLogging.TransAuditLogMain through TransAuditLog.GCModule.
''' </summary>
Public Enum TransAuditLogModule
    Underwriting = 1
    Accounts = 2
    Claims = 3
    Generic = 4
    RI = 5
End Enum
''' <summary>
''' Lifecycle of one audit transaction. It is first saved as Initiated (0) to obtain an ID, then
''' saved again with that ID as Success (1) or Failed (-1). TransAuditLog looks for an existing row
''' with STATUS 0 before it accepts the second save.
''' </summary>
Public Enum TransAuditLogStatus
    Initiated = 0
    Success = 1
    Failed = -1
End Enum
''' <summary>
''' Severity passed to GenLogging. Both audit-log savers in these files send Info.
''' </summary>
Public Enum LogType
    Debug = 1
    [Error] = 2
    Info = 3
    Fatal = 4
    Warning = 5
End Enum
