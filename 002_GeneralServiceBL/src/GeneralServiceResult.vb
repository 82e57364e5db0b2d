' Carries the outcome of a general service call back to its caller as a serializable data
' contract. GeneralServiceResult bundles status text, a proposal status, currency and
' exchange-rate figures, premium and workflow objects, and arrays of covernote, quotation and
' proposal rows. clsCovernoteDTLS is the row type for the covernote array. Neither class computes
' anything: callers fill the properties, and the serializer reads them back through the same
' getters. Some setters replace a Nothing string with "" (or "0" for GVW and LCC), so after any
' assignment those properties return a string rather than Nothing; the other setters store the
' value as given.
Imports DbUtility
Imports HCode
Imports LOGON
Imports System.Web

''' <summary>
''' The class is marked both Serializable and DataContract. DataContractSerializer uses only the
''' DataMember properties, while formatters driven by Serializable work on the private fields, so
''' renaming either a property or a field can change a serialized form. None of these DataMembers
''' has an Order, so DataContractSerializer writes them in alphabetical order of their names, not in
''' declaration order.
''' </summary>
<Serializable()> _
 <System.Runtime.Serialization.DataContract()> Public Class GeneralServiceResult

    ''' <summary>
    ''' Starts as Nothing, as does every object-typed member of this class, so consumers must test
    ''' for Nothing before they use it.
    ''' </summary>
    Private objCVConfWFHelper As ConfWFHelper = Nothing
    <System.Runtime.Serialization.DataMember()> Public Property ConfWFHelper() As ConfWFHelper
        Get
            Return objCVConfWFHelper
        End Get
        Set(ByVal value As ConfWFHelper)
            objCVConfWFHelper = value
        End Set
    End Property
    Private objCVWorkFlowStateInfo As WorkFlowStateInfo = Nothing
    <System.Runtime.Serialization.DataMember()> Public Property WorkFlowStateInfo() As WorkFlowStateInfo
        Get
            Return objCVWorkFlowStateInfo
        End Get
        Set(ByVal value As WorkFlowStateInfo)
            objCVWorkFlowStateInfo = value
        End Set
    End Property
    Private strCVSuccessText As String = ""
    <System.Runtime.Serialization.DataMember()> Public Property SuccessText() As String
        Get
            Return strCVSuccessText
        End Get
        Set(ByVal value As String)
            ' The comparison only skips assigning an identical value. VB's string <> treats
            ' Nothing as equal to "", so assigning Nothing while the text is "" keeps "".
            ' Assigning Nothing after the text was "Done" stores Nothing, because SuccessText does
            ' not normalise the way ErrorMsg does.
            If value <> strCVSuccessText Then
                strCVSuccessText = value
            End If
        End Set
    End Property
    ''' <summary>
    ''' ErrorText stores whatever it is given, Nothing included, whereas ErrorMsg further down
    ''' converts Nothing to "". They are separate fields, and nothing here keeps them in step.
    ''' </summary>
    Private strCVErrorText As String = ""
    <System.Runtime.Serialization.DataMember()> Public Property ErrorText() As String
        Get
            Return strCVErrorText
        End Get
        Set(ByVal value As String)
            strCVErrorText = value
        End Set
    End Property
    ''' <summary>
    ''' Result, ResultQC, ProposalStatus and ProposalStatusDescription are free-form strings that
    ''' default to ""; this class enforces no set of allowed values.
    ''' </summary>
    Private strCVResult As String = ""
    <System.Runtime.Serialization.DataMember()> Public Property Result() As String
        Get
            Return strCVResult
        End Get
        Set(ByVal value As String)
            strCVResult = value
        End Set
    End Property

    ''' <summary>
    ''' BaseCurrency and Currency are separate Currency objects, both Nothing until assigned. No
    ''' code here links them to ExchangeRate or to the amount properties.
    ''' </summary>
    Private objCVBaseCurrency As Currency = Nothing
    <System.Runtime.Serialization.DataMember()> Public Property BaseCurrency() As Currency
        Get
            Return objCVBaseCurrency
        End Get
        Set(ByVal value As Currency)
            objCVBaseCurrency = value
        End Set
    End Property

    Private objCVCurrency As Currency = Nothing
    <System.Runtime.Serialization.DataMember()> Public Property Currency() As Currency
        Get
            Return objCVCurrency
        End Get
        Set(ByVal value As Currency)
            objCVCurrency = value
        End Set
    End Property

    Private objCVPremium As Premium = Nothing
    <System.Runtime.Serialization.DataMember()> Public Property Premium() As Premium
        Get
            Return objCVPremium
        End Get
        Set(ByVal value As Premium)
            objCVPremium = value
        End Set
    End Property

    Private strCVResultQC As String = ""
    <System.Runtime.Serialization.DataMember()> Public Property ResultQC() As String
        Get
            Return strCVResultQC
        End Get
        Set(ByVal value As String)
            strCVResultQC = value
        End Set
    End Property

    Private strCVProposalStatus As String = ""
    <System.Runtime.Serialization.DataMember()> Public Property ProposalStatus() As String
        Get
            Return strCVProposalStatus
        End Get
        Set(ByVal value As String)
            strCVProposalStatus = value
        End Set
    End Property
    Private strCVProposalStatusDescription As String = ""
    <System.Runtime.Serialization.DataMember()> Public Property ProposalStatusDescription() As String
        Get
            Return strCVProposalStatusDescription
        End Get
        Set(ByVal value As String)
            strCVProposalStatusDescription = value
        End Set
    End Property

    ''' <summary>
    ''' ExchangeRate and ExchangeRateInverse are stored independently and both default to 0. Nothing
    ''' computes one from the other, so a caller that sets only ExchangeRate to 4 leaves the inverse
    ''' at 0, not 0.25.
    ''' </summary>
    Private dblCVExchangeRate As Double = 0
    <System.Runtime.Serialization.DataMember()> Public Property ExchangeRate() As Double
        Get
            Return dblCVExchangeRate
        End Get
        Set(ByVal value As Double)
            dblCVExchangeRate = value
        End Set
    End Property

    Private dblCVExchangeRateInverse As Double = 0
    <System.Runtime.Serialization.DataMember()> Public Property ExchangeRateInverse() As Double
        Get
            Return dblCVExchangeRateInverse
        End Get
        Set(ByVal value As Double)
            dblCVExchangeRateInverse = value
        End Set
    End Property

    ''' <summary>
    ''' CurrencyAmount and CurrencyAmountConverted are Doubles despite the str prefix on their
    ''' fields. The class does not derive the converted amount from the rate, so the caller must set
    ''' both.
    ''' </summary>
    Private strCVCurrAmount As Double = 0
    <System.Runtime.Serialization.DataMember()> Public Property CurrencyAmount() As Double
        Get
            Return strCVCurrAmount
        End Get
        Set(ByVal value As Double)
            strCVCurrAmount = value
        End Set
    End Property

    Private strCVCurrAmountConverted As Double = 0
    <System.Runtime.Serialization.DataMember()> Public Property CurrencyAmountConverted() As Double
        Get
            Return strCVCurrAmountConverted
        End Get
        Set(ByVal value As Double)
            strCVCurrAmountConverted = value
        End Set
    End Property
    ''' <summary>
    ''' This field has no initializer, so the array is Nothing, not empty, until assigned. The same
    ''' holds for the quotation array below, so code that iterates ClsCovernoteDTLS or
    ''' ClsQuotationDTLS must handle Nothing.
    ''' </summary>
    Private strCVclsCovernoteDTLS() As clsCovernoteDTLS
    <System.Runtime.Serialization.DataMember()> Public Property ClsCovernoteDTLS() As clsCovernoteDTLS()
        Get
            Return strCVclsCovernoteDTLS
        End Get
        Set(ByVal value As clsCovernoteDTLS())
            strCVclsCovernoteDTLS = value
        End Set
    End Property

    Private strCVclsQuotationDTLS() As clsQuotationDTLS
    <System.Runtime.Serialization.DataMember()> Public Property ClsQuotationDTLS() As clsQuotationDTLS()
        Get
            Return strCVclsQuotationDTLS
        End Get
        Set(ByVal value As clsQuotationDTLS())
            strCVclsQuotationDTLS = value
        End Set
    End Property

    Private strCVErrMsg As String = ""
    <System.Runtime.Serialization.DataMember()> Public Property ErrorMsg() As String
        Get
            Return strCVErrMsg
        End Get
        Set(ByVal value As String)
            strCVErrMsg = value
            ' Because Nothing is turned into "", ErrorMsg can be compared or concatenated without
            ' a Nothing check after any assignment.
            If IsNothing(strCVErrMsg) Then
                strCVErrMsg = ""
            End If
        End Set
    End Property

    ''' <summary>
    ''' The getter returns the stored array reference itself, so a caller that changes elements of
    ''' ProposalLOV changes what this result holds and later serializes.
    ''' </summary>
    Private arrCVProposalLOV() As clsProposalData = Nothing
    <System.Runtime.Serialization.DataMember()> Public Property ProposalLOV() As clsProposalData()
        Get
            Return arrCVProposalLOV
        End Get
        Set(ByVal value As clsProposalData())
            arrCVProposalLOV = value
        End Set
    End Property



End Class
''' <summary>
''' Holds one covernote row, with every value held as text, including dates, times and capacities;
''' nothing here parses or validates them. Each property's DataMember Order, from 0 to 22, fixes its
''' position in DataContractSerializer output, so inserting a member or renumbering changes the
''' element order consumers see.
''' </summary>
<Serializable()> _
  <System.Runtime.Serialization.DataContract()> Public Class clsCovernoteDTLS
    ''' <summary>
    ''' The backing fields start as "", so a new row returns "" for every property, GVW and LCC
    ''' included, until a setter runs.
    ''' </summary>
    Private strCVproduct_name As String = ""
    Private strCVCOVERNOTE_TYPE As String = ""
    Private strCVmanual_covernote_number As String = ""
    Private strCVREGISTRATION_MARKS As String = ""
    Private strCVREGISTRATION_NO As String = ""
    Private strCVDATE_OF_ISSUE As String = ""
    Private strCVTIME_OF_ISSUE As String = ""
    Private strCVPERIOD_OF_VALIDITY As String = ""
    Private strCVvehicle_make As String = ""
    Private strCVMANUFACTURE_YEAR As String = ""
    Private strCVGVW As String = ""
    Private strCVLCC As String = ""
    Private strCVprivate_carrying_capacity As String = ""
    Private strCVvehicle_model As String = ""
    Private strCVengine_number As String = ""
    Private strCVchassis_number As String = ""
    Private strCVNAME_OF_INSURED As String = ""
    Private strCVADDRESS_OF_INSURED As String = ""
    Private strCVBRANCH_OFFICE_NAME As String = ""
    Private strCVREGD_OFFICE As String = ""
    Private strCVDATE_OF_EXPIRY_OF_INSURENCE As String = ""
    Private strCVCOVERNOTE_NO As String = ""
    Private strCVCUBIC_CAPACITY As String = ""


    ''' <summary>
    ''' Every setter in this class follows the same pattern: it stores the value, then replaces
    ''' Nothing with a default. As a result the getter never returns Nothing once the property has
    ''' been assigned.
    ''' </summary>
    <System.Runtime.Serialization.DataMember(Order:=0)> Public Property PRODUCT_NAME() As String
        Get
            Return strCVproduct_name
        End Get
        Set(ByVal value As String)
            strCVproduct_name = value
            If IsNothing(strCVproduct_name) Then
                strCVproduct_name = ""
            End If
        End Set
    End Property
    <System.Runtime.Serialization.DataMember(Order:=1)> Public Property COVERNOTE_TYPE() As String
        Get
            Return strCVCOVERNOTE_TYPE
        End Get
        Set(ByVal value As String)
            strCVCOVERNOTE_TYPE = value
            If IsNothing(strCVCOVERNOTE_TYPE) Then
                strCVCOVERNOTE_TYPE = ""
            End If
        End Set
    End Property
    ''' <summary>
    ''' Data member names come from the property names, not the field names. MANUAL_COVERNOTE_NO is
    ''' backed by strCVmanual_covernote_number, and the same kind of mismatch holds for
    ''' CARRYING_CAPACITY, CHESSIS_NO and AUTO_COVERNOTE_NO. Renaming a property therefore changes
    ''' the data contract name, while renaming a field changes only the Serializable form.
    ''' </summary>
    <System.Runtime.Serialization.DataMember(Order:=2)> Public Property MANUAL_COVERNOTE_NO() As String
        Get
            Return strCVmanual_covernote_number
        End Get
        Set(ByVal value As String)
            strCVmanual_covernote_number = value
            If IsNothing(strCVmanual_covernote_number) Then
                strCVmanual_covernote_number = ""
            End If
        End Set
    End Property
    <System.Runtime.Serialization.DataMember(Order:=3)> Public Property REGISTRATION_MARKS() As String
        Get
            Return strCVREGISTRATION_MARKS
        End Get
        Set(ByVal value As String)
            strCVREGISTRATION_MARKS = value
            If IsNothing(strCVREGISTRATION_MARKS) Then
                strCVREGISTRATION_MARKS = ""
            End If
        End Set
    End Property
    <System.Runtime.Serialization.DataMember(Order:=4)> Public Property REGISTRATION_NO() As String
        Get
            Return strCVREGISTRATION_NO
        End Get
        Set(ByVal value As String)
            strCVREGISTRATION_NO = value
            If IsNothing(strCVREGISTRATION_NO) Then
                strCVREGISTRATION_NO = ""
            End If
        End Set
    End Property
    ''' <summary>
    ''' DATE_OF_ISSUE and TIME_OF_ISSUE are separate strings, kept in whatever format the caller
    ''' supplies; nothing combines or checks them.
    ''' </summary>
    <System.Runtime.Serialization.DataMember(Order:=5)> Public Property DATE_OF_ISSUE() As String
        Get
            Return strCVDATE_OF_ISSUE
        End Get
        Set(ByVal value As String)
            strCVDATE_OF_ISSUE = value
            If IsNothing(strCVDATE_OF_ISSUE) Then
                strCVDATE_OF_ISSUE = ""
            End If
        End Set
    End Property
    <System.Runtime.Serialization.DataMember(Order:=6)> Public Property TIME_OF_ISSUE() As String
        Get
            Return strCVTIME_OF_ISSUE
        End Get
        Set(ByVal value As String)
            strCVTIME_OF_ISSUE = value
            If IsNothing(strCVTIME_OF_ISSUE) Then
                strCVTIME_OF_ISSUE = ""
            End If
        End Set
    End Property
    <System.Runtime.Serialization.DataMember(Order:=7)> Public Property PERIOD_OF_VALIDITY() As String
        Get
            Return strCVPERIOD_OF_VALIDITY
        End Get
        Set(ByVal value As String)
            strCVPERIOD_OF_VALIDITY = value
            If IsNothing(strCVPERIOD_OF_VALIDITY) Then
                strCVPERIOD_OF_VALIDITY = ""
            End If
        End Set
    End Property
    <System.Runtime.Serialization.DataMember(Order:=8)> Public Property VEHICLE_MAKE() As String
        Get
            Return strCVvehicle_make
        End Get
        Set(ByVal value As String)
            strCVvehicle_make = value
            If IsNothing(strCVvehicle_make) Then
                strCVvehicle_make = ""
            End If
        End Set
    End Property
    <System.Runtime.Serialization.DataMember(Order:=9)> Public Property MANUFACTURE_YEAR() As String
        Get
            Return strCVMANUFACTURE_YEAR
        End Get
        Set(ByVal value As String)
            strCVMANUFACTURE_YEAR = value
            If IsNothing(strCVMANUFACTURE_YEAR) Then
                strCVMANUFACTURE_YEAR = ""
            End If
        End Set
    End Property
    <System.Runtime.Serialization.DataMember(Order:=10)> Public Property GVW() As String
        Get
            Return strCVGVW
        End Get
        Set(ByVal value As String)
            strCVGVW = value
            If IsNothing(strCVGVW) Then
                ' Unlike the other properties, GVW turns an assigned Nothing into "0" rather than
                ' "". Setting GVW = Nothing and then reading it gives "0", while a row whose GVW
                ' was never set still reads "".
                strCVGVW = "0"
            End If
        End Set
    End Property
    <System.Runtime.Serialization.DataMember(Order:=11)> Public Property LCC() As String
        Get
            Return strCVLCC
        End Get
        Set(ByVal value As String)
            strCVLCC = value
            If IsNothing(strCVLCC) Then
                ' LCC uses the same "0" default as GVW, with the same difference between never set
                ' ("") and set to Nothing ("0").
                strCVLCC = "0"
            End If
        End Set
    End Property
    <System.Runtime.Serialization.DataMember(Order:=12)> Public Property CARRYING_CAPACITY() As String
        Get
            Return strCVprivate_carrying_capacity
        End Get
        Set(ByVal value As String)
            strCVprivate_carrying_capacity = value
            If IsNothing(strCVprivate_carrying_capacity) Then
                strCVprivate_carrying_capacity = ""
            End If
        End Set
    End Property
    <System.Runtime.Serialization.DataMember(Order:=13)> Public Property VEHICLE_MODEL() As String
        Get
            Return strCVvehicle_model
        End Get
        Set(ByVal value As String)
            strCVvehicle_model = value
            If IsNothing(strCVvehicle_model) Then
                strCVvehicle_model = ""
            End If
        End Set
    End Property
    <System.Runtime.Serialization.DataMember(Order:=14)> Public Property ENGINE_NO() As String
        Get
            Return strCVengine_number
        End Get
        Set(ByVal value As String)
            strCVengine_number = value
            If IsNothing(strCVengine_number) Then
                strCVengine_number = ""
            End If
        End Set
    End Property
    ''' <summary>
    ''' CHESSIS_NO is the serialized name exactly as spelled, so changing it to match the field
    ''' would change the data member name consumers receive.
    ''' </summary>
    <System.Runtime.Serialization.DataMember(Order:=15)> Public Property CHESSIS_NO() As String
        Get
            Return strCVchassis_number
        End Get
        Set(ByVal value As String)
            strCVchassis_number = value
            If IsNothing(strCVchassis_number) Then
                strCVchassis_number = ""
            End If
        End Set
    End Property
    <System.Runtime.Serialization.DataMember(Order:=16)> Public Property NAME_OF_INSURED() As String
        Get
            Return strCVNAME_OF_INSURED
        End Get
        Set(ByVal value As String)
            strCVNAME_OF_INSURED = value
            If IsNothing(strCVNAME_OF_INSURED) Then
                strCVNAME_OF_INSURED = ""
            End If
        End Set
    End Property
    <System.Runtime.Serialization.DataMember(Order:=17)> Public Property ADDRESS_OF_INSURED() As String
        Get
            Return strCVADDRESS_OF_INSURED
        End Get
        Set(ByVal value As String)
            strCVADDRESS_OF_INSURED = value
            If IsNothing(strCVADDRESS_OF_INSURED) Then
                strCVADDRESS_OF_INSURED = ""
            End If
        End Set
    End Property
    <System.Runtime.Serialization.DataMember(Order:=18)> Public Property BRANCH_OFFICE_NAME() As String
        Get
            Return strCVBRANCH_OFFICE_NAME
        End Get
        Set(ByVal value As String)
            strCVBRANCH_OFFICE_NAME = value
            If IsNothing(strCVBRANCH_OFFICE_NAME) Then
                strCVBRANCH_OFFICE_NAME = ""
            End If
        End Set
    End Property
    <System.Runtime.Serialization.DataMember(Order:=19)> Public Property REGD_OFFICE() As String
        Get
            Return strCVREGD_OFFICE
        End Get
        Set(ByVal value As String)
            strCVREGD_OFFICE = value
            If IsNothing(strCVREGD_OFFICE) Then
                strCVREGD_OFFICE = ""
            End If
        End Set
    End Property
    <System.Runtime.Serialization.DataMember(Order:=20)> Public Property DATE_OF_EXPIRY_OF_INSURENCE() As String
        Get
            Return strCVDATE_OF_EXPIRY_OF_INSURENCE
        End Get
        Set(ByVal value As String)
            strCVDATE_OF_EXPIRY_OF_INSURENCE = value
            If IsNothing(strCVDATE_OF_EXPIRY_OF_INSURENCE) Then
                strCVDATE_OF_EXPIRY_OF_INSURENCE = ""
            End If
        End Set
    End Property
    ''' <summary>
    ''' AUTO_COVERNOTE_NO is backed by strCVCOVERNOTE_NO, a field separate from the one behind
    ''' MANUAL_COVERNOTE_NO at Order 2, so one row can carry both numbers.
    ''' </summary>
    <System.Runtime.Serialization.DataMember(Order:=21)> Public Property AUTO_COVERNOTE_NO() As String
        Get
            Return strCVCOVERNOTE_NO
        End Get
        Set(ByVal value As String)
            strCVCOVERNOTE_NO = value
            If IsNothing(strCVCOVERNOTE_NO) Then
                strCVCOVERNOTE_NO = ""
            End If
        End Set
    End Property
    ''' <summary>
    ''' CUBIC_CAPACITY comes last at Order 22; a new member needs a higher Order to keep the
    ''' existing element positions.
    ''' </summary>
    <System.Runtime.Serialization.DataMember(Order:=22)> Public Property CUBIC_CAPACITY() As String
        Get
            Return strCVCUBIC_CAPACITY
        End Get
        Set(ByVal value As String)
            strCVCUBIC_CAPACITY = value
            If IsNothing(strCVCUBIC_CAPACITY) Then
                strCVCUBIC_CAPACITY = ""
            End If
        End Set
    End Property

End Class
