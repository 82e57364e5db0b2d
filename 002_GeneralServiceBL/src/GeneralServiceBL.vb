' Reads proposal, premium, currency, exchange-rate, list-of-values and workflow data from database
' tables through DbUtility.DataObjectClass. Each result is shaped into a GeneralServiceResult, a
' string, a DataTable or an array of LOVDetails. Most methods build one SQL statement with single
' quotes in string inputs doubled, read one row or table, and replace DBNull with 0, empty text or
' a default. Most report failure through ErrorText or a fallback value rather than by throwing.
' Both constructors switch the calling thread to en-US with a dd/MM/yyyy short date pattern, and
' the dates formatted for the rate-log queries depend on that culture. The currency methods share
' SetCurrencyDetails to describe both currencies, GetWorkFlowMessageList builds on
' GetWorkFlowMessageHtml, and GetFormattedProductMessage fills placeholders through
' SetMessageDefaultValue.
Option Explicit On 

Imports System.Collections.Generic
Imports System.Data
Imports HCodeDll
Imports System.Threading
Imports System.Globalization
Imports System.Runtime.Serialization
Imports System.Workflow.Runtime
Imports System.Web

Friend Class GeneralServiceBL
    ''' <summary>
    ''' Created with useUserOverride False, so user overrides of the en-US settings on the machine
    ''' are ignored. Each instance gets its own writable culture object, which is why the
    ''' constructors can change its short date pattern.
    ''' </summary>
    Dim Fmt As CultureInfo = New CultureInfo("en-US", False)
    ''' <summary>
    ''' Holds the parameters given to the second constructor or to the property setter. It stays
    ''' Nothing after the parameterless constructor until GenServiceParam is set, and
    ''' GetBaseCurrencySymbol reads it.
    ''' </summary>
    Private objCVGenServiceParam As GeneralServiceParam = Nothing

    ''' <summary>
    ''' Sets the culture of the calling thread, not just of this object, so all later
    ''' culture-sensitive formatting and parsing on that thread uses en-US with dd/MM/yyyy short
    ''' dates. The pattern is changed after the assignment, so it is Fmt's own DateTimeFormat that
    ''' is modified.
    ''' </summary>
    Public Sub New()
        Thread.CurrentThread.CurrentCulture = Fmt
        Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
    End Sub

    ''' <summary>
    ''' Applies the same thread culture as the parameterless constructor. It then keeps the given
    ''' parameters for GetBaseCurrencySymbol.
    ''' </summary>
    Public Sub New(ByVal objLVGeneralServiceParam As GeneralServiceParam)
        Thread.CurrentThread.CurrentCulture = Fmt
        Thread.CurrentThread.CurrentCulture.DateTimeFormat.ShortDatePattern = "dd/MM/yyyy"
        objCVGenServiceParam = objLVGeneralServiceParam
    End Sub

    ''' <summary>
    ''' The getter is Private, so code outside the class can supply parameters but only this class
    ''' can read them back.
    ''' </summary>
    Friend Property GenServiceParam() As GeneralServiceParam
        Private Get
            Return objCVGenServiceParam
        End Get
        Set(ByVal value As GeneralServiceParam)
            objCVGenServiceParam = value
        End Set
    End Property

    ''' <summary>
    ''' Reads a transaction's status code and its description. Because of the inner join with the
    ''' status master, a status code with no master entry yields no row, leaves both fields empty
    ''' and sets "No Record found.". A database failure puts the exception message in ErrorText and
    ''' returns the result with empty status fields.
    ''' </summary>
    Friend Function GetProposalStatus(ByVal strProposalNo As String) As GeneralServiceResult
        Dim strStatus As String = ""
        Dim strStatusDesc As String = ""
        Dim objDO As New DbUtility.DataObjectClass
        Dim dTable As DataRow
        Dim objResult As New GeneralServiceResult
        Dim strSQL As String

        Try
            ' Single quotes in the proposal number are doubled so the value stays inside the SQL
            ' string literal; for example, O'1 is sent as O''1.
            strSQL = "select STATUS,PROPSTAT_DESC from ins.cnfgtr_d_all_transactions dat inner join confsys.cnfgtr_propstat_mstr cpm on dat.STATUS = cpm.PROPSTAT_CODE where dat.TRANS_ID='" & Replace(strProposalNo, "'", "''") & "'"
            dTable = objDO.getSQLDataRow(strSQL)
            ' The code treats a Nothing row as no match. A DBNull column becomes an empty string
            ' rather than an error.
            If dTable IsNot Nothing Then
                strStatus = IIf(IsDBNull(dTable("STATUS")), "", dTable("STATUS"))
                strStatusDesc = IIf(IsDBNull(dTable("PROPSTAT_DESC")), "", dTable("PROPSTAT_DESC"))
            Else
                objResult.ErrorText = "No Record found."
            End If
            objResult.ProposalStatus = strStatus
            objResult.ProposalStatusDescription = strStatusDesc
            Return objResult
        Catch ex As Exception
            objResult.ErrorText = ex.Message
        Finally
            objDO = Nothing
        End Try
        Return objResult
    End Function

    ''' <summary>
    ''' Reads eighteen amount columns of one proposal into a Premium, with each DBNull column
    ''' becoming 0. When no row matches, the Premium is still attached with every amount 0 and
    ''' ErrorText says "No Record found.", so callers must check ErrorText rather than Premium to
    ''' detect a missing proposal. If the query or a conversion throws, Premium is never assigned
    ''' and only ErrorText is set.
    ''' </summary>
    Friend Function GetPremium(ByVal strProposalNo As String) As GeneralServiceResult
        Dim dblTotalSI As Double = 0
        Dim dblEndorsementSI As Double = 0
        Dim dblBasicPremium As Double = 0
        Dim dblNetPremium As Double = 0
        Dim dblServiceTax As Double = 0
        Dim dblStampDuty As Double = 0
        Dim dblTotalPremium As Double = 0
        Dim dblTerrorismPremium As Double = 0
        Dim dblEndorsementPremium As Double = 0
        Dim dblEndorsementServiceTax As Double = 0
        Dim dblEndorsementStampDuty As Double = 0
        Dim dblEndorsementERFAmount As Double = 0
        Dim dblEndorsementTerrorismPremium As Double = 0
        Dim dblERFAmount As Double = 0
        Dim dblNetODPremium As Double = 0
        Dim dblNetTPPremium As Double = 0
        Dim dblODLoadingRate As Double = 0
        Dim dblTPLoadingRate As Double = 0
        Dim strSQL As String
        Dim objDO As New DbUtility.DataObjectClass
        Dim dTable As DataRow
        Dim objPremium As New Premium
        Dim objResult As New GeneralServiceResult

        Try
            strSQL = "select NUM_TOTAL_SI,NUM_ENDORSEMENT_SI,NUM_BASIC_PREMIUM,NUM_NET_PREMIUM,NUM_SERVICE_TAX," & _
            "NUM_STAMP_DUTY,NUM_TOTAL_PREMIUM,NUM_TERRORISM_PREMIUM,NUM_ENDORSEMENT_PREMIUM,NUM_ENDORSEMENT_SERVICE_TAX," & _
            "NUM_ENDORSEMENT_STAMP_DUTY,NUM_ENDORSEMENT_ERF_AMOUNT,NUM_ENDORSEMENT_TERRORISM_PREM,NUM_ERF_AMOUNT," & _
            "NUM_NET_OD_PREMIUM,NUM_NET_TP_PREMIUM,NUM_OD_LOADING_RATE,NUM_TP_LOADING_RATE from INS.GEN_PROP_INFORMATION_TAB" & _
            " where NUM_REFERENCE_NUMBER='" & Replace(strProposalNo, "'", "''") & "'"


            dTable = objDO.getSQLDataRow(strSQL)
            If dTable IsNot Nothing Then
                ' IIf evaluates both branches, which does no harm here because indexing a DataRow
                ' returns DBNull without throwing. The chosen Object is then converted to Double,
                ' so a non-numeric value would throw and land in the Catch.
                dblTotalSI = IIf(IsDBNull(dTable("NUM_TOTAL_SI")), 0, dTable("NUM_TOTAL_SI"))

                dblEndorsementSI = IIf(IsDBNull(dTable("NUM_ENDORSEMENT_SI")), 0, dTable("NUM_ENDORSEMENT_SI"))

                dblBasicPremium = IIf(IsDBNull(dTable("NUM_BASIC_PREMIUM")), 0, dTable("NUM_BASIC_PREMIUM"))

                dblNetPremium = IIf(IsDBNull(dTable("NUM_NET_PREMIUM")), 0, dTable("NUM_NET_PREMIUM"))

                dblServiceTax = IIf(IsDBNull(dTable("NUM_SERVICE_TAX")), 0, dTable("NUM_SERVICE_TAX"))
                dblStampDuty = IIf(IsDBNull(dTable("NUM_STAMP_DUTY")), 0, dTable("NUM_STAMP_DUTY"))

                dblTotalPremium = IIf(IsDBNull(dTable("NUM_TOTAL_PREMIUM")), 0, dTable("NUM_TOTAL_PREMIUM"))
                dblTerrorismPremium = IIf(IsDBNull(dTable("NUM_TERRORISM_PREMIUM")), 0, dTable("NUM_TERRORISM_PREMIUM"))
                dblEndorsementPremium = IIf(IsDBNull(dTable("NUM_ENDORSEMENT_PREMIUM")), 0, dTable("NUM_ENDORSEMENT_PREMIUM"))
                dblEndorsementServiceTax = IIf(IsDBNull(dTable("NUM_ENDORSEMENT_SERVICE_TAX")), 0, dTable("NUM_ENDORSEMENT_SERVICE_TAX"))

                dblEndorsementStampDuty = IIf(IsDBNull(dTable("NUM_ENDORSEMENT_STAMP_DUTY")), 0, dTable("NUM_ENDORSEMENT_STAMP_DUTY"))

                dblEndorsementERFAmount = IIf(IsDBNull(dTable("NUM_ENDORSEMENT_ERF_AMOUNT")), 0, dTable("NUM_ENDORSEMENT_ERF_AMOUNT"))

                dblEndorsementTerrorismPremium = IIf(IsDBNull(dTable("NUM_ENDORSEMENT_TERRORISM_PREM")), 0, dTable("NUM_ENDORSEMENT_TERRORISM_PREM"))
                dblERFAmount = IIf(IsDBNull(dTable("NUM_ERF_AMOUNT")), 0, dTable("NUM_ERF_AMOUNT"))

                dblNetODPremium = IIf(IsDBNull(dTable("NUM_NET_OD_PREMIUM")), 0, dTable("NUM_NET_OD_PREMIUM"))

                dblNetTPPremium = IIf(IsDBNull(dTable("NUM_NET_TP_PREMIUM")), 0, dTable("NUM_NET_TP_PREMIUM"))

                dblODLoadingRate = IIf(IsDBNull(dTable("NUM_OD_LOADING_RATE")), 0, dTable("NUM_OD_LOADING_RATE"))
                dblTPLoadingRate = IIf(IsDBNull(dTable("NUM_TP_LOADING_RATE")), 0, dTable("NUM_TP_LOADING_RATE"))


            Else
                objResult.ErrorText = "No Record found."
            End If
            ' These assignments run on both the found and the not-found path, which is how the
            ' not-found case ends up with a Premium of zeros.
            objPremium.TotalSI = dblTotalSI
            objPremium.EndorsementSI = dblEndorsementSI
            objPremium.BasicPremium = dblBasicPremium
            objPremium.NetPremium = dblNetPremium
            objPremium.ServiceTax = dblServiceTax
            objPremium.StampDuty = dblStampDuty
            objPremium.TotalPremium = dblTotalPremium
            objPremium.TerrorismPremium = dblTerrorismPremium
            objPremium.EndorsementPremium = dblEndorsementPremium
            objPremium.EndorsementServiceTax = dblEndorsementServiceTax
            objPremium.EndorsementStampDuty = dblEndorsementStampDuty
            objPremium.EndorsementERFAmount = dblEndorsementERFAmount
            objPremium.EndorsementTerrorismPremium = dblEndorsementTerrorismPremium
            objPremium.ERFAmount = dblERFAmount
            objPremium.NetODPremium = dblNetODPremium
            objPremium.NetTPPremium = dblNetTPPremium
            objPremium.ODLoadingRate = dblODLoadingRate
            objPremium.TPLoadingRate = dblTPLoadingRate
            objResult.Premium = objPremium
        Catch ex As Exception
            objResult.ErrorText = ex.Message
        Finally
            objDO = Nothing
        End Try
        Return objResult
    End Function

    ''' <summary>
    ''' Starts from the symbol in the parameter object. It replaces that symbol with TXT_CURR_SYM of
    ''' the currency row whose NUM_CURR_INDEX is 0, when that row exists and the value is not null.
    ''' The parameter object must be set first, because GenServiceParam.BaseCurrencySymbol is read
    ''' in the declaration outside the Try and a Nothing parameter object throws to the caller.
    ''' Query errors are swallowed and the parameter value is returned.
    ''' </summary>
    Friend Function GetBaseCurrencySymbol() As String
        Dim strBaseCurrencySymbol As String = GenServiceParam.BaseCurrencySymbol
        Dim objDO As New DbUtility.DataObjectClass
        Dim dTable As DataRow
        Dim strSQL As String

        Try
            strSQL = "SELECT TXT_CURR_SYM FROM CONFSYS.CNFGTR_FOREX_CURRENCY_MSTR WHERE NUM_CURR_INDEX=0"
            dTable = objDO.getSQLDataRow(strSQL)
            If dTable IsNot Nothing Then
                strBaseCurrencySymbol = IIf(IsDBNull(dTable("TXT_CURR_SYM")), strBaseCurrencySymbol, dTable("TXT_CURR_SYM"))
            End If
        Catch ex As Exception
        Finally
            objDO = Nothing
        End Try
        Return strBaseCurrencySymbol
    End Function

    ''' <summary>
    ''' Does the same lookup as GetBaseCurrencySymbol, but on TXT_CURR_DISP_SYM and with the literal
    ''' Rs as fallback, so no parameter object is needed. A missing row, a null value or a query
    ''' error all return Rs.
    ''' </summary>
    Friend Function GetBaseCurrencyDisplaySymbol() As String
        Dim strBaseCurrencyDisplaySymbol As String = "Rs"
        Dim objDO As New DbUtility.DataObjectClass
        Dim dTable As DataRow
        Dim strSQL As String

        Try
            strSQL = "SELECT TXT_CURR_DISP_SYM FROM CONFSYS.CNFGTR_FOREX_CURRENCY_MSTR WHERE NUM_CURR_INDEX=0"
            dTable = objDO.getSQLDataRow(strSQL)
            If dTable IsNot Nothing Then
                strBaseCurrencyDisplaySymbol = IIf(IsDBNull(dTable("TXT_CURR_DISP_SYM")), strBaseCurrencyDisplaySymbol, dTable("TXT_CURR_DISP_SYM"))
            End If
        Catch ex As Exception
        Finally
            objDO = Nothing
        End Try
        Return strBaseCurrencyDisplaySymbol
    End Function

    ''' <summary>
    ''' Describes both currencies, reads the current rate pair for the base and target symbols, and
    ''' multiplies the amount by one of the two rates. With boolTargetToBase True it uses the
    ''' inverse rate, otherwise the rate. For example, amount 100 with rate 0.5 and inverse 2 gives
    ''' 200 target-to-base and 50 the other way, each then passed through FormattedData. With no
    ''' rate row both rates stay 0, the converted amount is FormattedData(0) and ErrorText is set,
    ''' yet every field is still filled.
    ''' </summary>
    Friend Function ConvertCurrency(ByVal objBaseCurrency As Currency, ByVal objCurrency As Currency, ByVal dblCurrencyAmount As Double, ByVal boolTargetToBase As Boolean) As GeneralServiceResult
        Dim objDO As New DbUtility.DataObjectClass
        Dim dTable As DataRow
        Dim strSQL As String
        Dim objResult As New GeneralServiceResult
        Dim dblExchangeRate As Double
        Dim dblExchangeRateInverse As Double
        Dim dblCurrencyAmountConverted As Double

        objResult.BaseCurrency = SetCurrencyDetails(objBaseCurrency)
        objResult.Currency = SetCurrencyDetails(objCurrency)
        dblExchangeRate = 0
        dblExchangeRateInverse = 0
        dblCurrencyAmountConverted = 0

        ' The unit definitions are loaded outside the Try, so a failure in UdTypes, GetAllUnits or
        ' the UDType lookup throws to the caller instead of reaching ErrorText. The unit type
        ' chosen by this fixed code processes both the input amount and the converted amount.
        Dim _UserDefinitionOBJ As New UnitDefinition.UdTypes(Format(Now(), "dd/MM/yyyy"))
        _UserDefinitionOBJ.GetAllUnits()
        Dim UdtypeOBJ As UnitDefinition.clsUdtype
        UdtypeOBJ = _UserDefinitionOBJ.UDType("F00006")
        Try
            ' The lookup is directional: the base symbol and target symbol must match the stored
            ' pair in that order, and a reversed pair finds no row.
            strSQL = "SELECT NUM_CURR_RATE,NUM_CURR_RATE_INVERSE FROM CONFSYS.CNFGTR_FOREX_RATE_MSTR WHERE " & _
                "TXT_CURR_BASE_SYM='" & Replace(objBaseCurrency.CurrencySymbol, "'", "''") & "' AND TXT_CURR_SYM='" & Replace(objCurrency.CurrencySymbol, "'", "''") & "'"
            dTable = objDO.getSQLDataRow(strSQL)
            If dTable IsNot Nothing Then
                dblExchangeRate = IIf(IsDBNull(dTable("NUM_CURR_RATE")), 0, dTable("NUM_CURR_RATE"))
                dblExchangeRateInverse = IIf(IsDBNull(dTable("NUM_CURR_RATE_INVERSE")), 0, dTable("NUM_CURR_RATE_INVERSE"))
            Else
                objResult.ErrorText = "No Record found."
            End If
            ' The input amount goes through FormattedData before the multiplication. The
            ' CurrencyAmount returned is this processed value, not the raw argument.
            dblCurrencyAmount = UdtypeOBJ.FormattedData(dblCurrencyAmount)
            If boolTargetToBase Then
                dblCurrencyAmountConverted = UdtypeOBJ.FormattedData(dblCurrencyAmount * dblExchangeRateInverse)
            Else
                dblCurrencyAmountConverted = UdtypeOBJ.FormattedData(dblCurrencyAmount * dblExchangeRate)
            End If
            objResult.ExchangeRate = dblExchangeRate
            objResult.ExchangeRateInverse = dblExchangeRateInverse
            objResult.CurrencyAmount = dblCurrencyAmount
            objResult.CurrencyAmountConverted = dblCurrencyAmountConverted
        Catch ex As Exception
            objResult.ErrorText = ex.Message
        Finally
            objDO = Nothing
        End Try
        Return objResult
    End Function

    ''' <summary>
    ''' Performs the same conversion as ConvertCurrency, but takes the rates from the log table as
    ''' they stood just before objDate.
    ''' </summary>
    Friend Function ConvertCurrencyLog(ByVal objBaseCurrency As Currency, ByVal objCurrency As Currency, ByVal dblCurrencyAmount As Double, ByVal boolTargetToBase As Boolean, ByVal objDate As Date) As GeneralServiceResult
        Dim objDO As New DbUtility.DataObjectClass
        Dim dTable As DataRow
        Dim strSQL As String
        Dim objResult As New GeneralServiceResult
        Dim dblExchangeRate As Double
        Dim dblExchangeRateInverse As Double
        Dim dblCurrencyAmountConverted As Double

        objResult.BaseCurrency = SetCurrencyDetails(objBaseCurrency)
        objResult.Currency = SetCurrencyDetails(objCurrency)
        dblExchangeRate = 0
        dblExchangeRateInverse = 0
        dblCurrencyAmountConverted = 0

        Dim _UserDefinitionOBJ As New UnitDefinition.UdTypes(Format(Now(), "dd/MM/yyyy"))
        _UserDefinitionOBJ.GetAllUnits()
        Dim UdtypeOBJ As UnitDefinition.clsUdtype
        UdtypeOBJ = _UserDefinitionOBJ.UDType("F00006")

        Try
            ' The inner query keeps log rows inserted strictly before objDate, newest first, and
            ' the outer ROWNUM=1 takes the first of them. ROWNUM sits outside because Oracle
            ' numbers rows before an ORDER BY in the same query. For example, with entries at
            ' 10:00 and 12:00 and objDate 11:30, the 10:00 rates are used; a row inserted exactly
            ' at objDate is not.
            strSQL = "SELECT NUM_CURR_RATE,NUM_CURR_RATE_INVERSE FROM(SELECT NUM_CURR_RATE,NUM_CURR_RATE_INVERSE " & _
                "FROM CONFSYS.CNFGTR_FOREX_RATE_MSTR_LOG WHERE TXT_CURR_BASE_SYM='" & _
                Replace(objBaseCurrency.CurrencySymbol, "'", "''") & "' AND TXT_CURR_SYM='" & _
                Replace(objCurrency.CurrencySymbol, "'", "''") & "' AND TO_DATE( '" & objDate.ToString("dd/MM/yyyy hh:mm:ss tt") & "', 'DD/MM/YYYY HH:MI:SS AM')" & _
                " > DAT_CURR_INSERT_DATE" & _
                " ORDER BY DAT_CURR_INSERT_DATE DESC)WHERE ROWNUM=1"

            ' A Nothing row here means no log entry precedes objDate, so both rates stay 0.
            dTable = objDO.getSQLDataRow(strSQL)
            If dTable IsNot Nothing Then
                dblExchangeRate = IIf(IsDBNull(dTable("NUM_CURR_RATE")), 0, dTable("NUM_CURR_RATE"))
                dblExchangeRateInverse = IIf(IsDBNull(dTable("NUM_CURR_RATE_INVERSE")), 0, dTable("NUM_CURR_RATE_INVERSE"))
            Else
                objResult.ErrorText = "No Record found."
            End If
            dblCurrencyAmount = UdtypeOBJ.FormattedData(dblCurrencyAmount)
            If boolTargetToBase Then
                dblCurrencyAmountConverted = UdtypeOBJ.FormattedData(dblCurrencyAmount * dblExchangeRateInverse)
            Else
                dblCurrencyAmountConverted = UdtypeOBJ.FormattedData(dblCurrencyAmount * dblExchangeRate)
            End If
            objResult.ExchangeRate = dblExchangeRate
            objResult.ExchangeRateInverse = dblExchangeRateInverse
            objResult.CurrencyAmount = dblCurrencyAmount
            objResult.CurrencyAmountConverted = dblCurrencyAmountConverted
        Catch ex As Exception
            objResult.ErrorText = ex.Message
        Finally
            objDO = Nothing
        End Try
        Return objResult
    End Function

    ''' <summary>
    ''' Returns only the current rate and inverse rate of the pair, with both currencies described
    ''' by SetCurrencyDetails. A missing pair leaves both rates 0 and sets ErrorText.
    ''' </summary>
    Friend Function GetExchangeRate(ByVal objBaseCurrency As Currency, ByVal objCurrency As Currency) As GeneralServiceResult
        Dim objDO As New DbUtility.DataObjectClass
        Dim dTable As DataRow
        Dim strSQL As String
        Dim objResult As New GeneralServiceResult
        Dim dblExchangeRate As Double
        Dim dblExchangeRateInverse As Double

        objResult.BaseCurrency = SetCurrencyDetails(objBaseCurrency)
        objResult.Currency = SetCurrencyDetails(objCurrency)
        dblExchangeRate = 0
        dblExchangeRateInverse = 0
        Try
            strSQL = "SELECT NUM_CURR_RATE,NUM_CURR_RATE_INVERSE FROM CONFSYS.CNFGTR_FOREX_RATE_MSTR WHERE " & _
                "TXT_CURR_BASE_SYM='" & Replace(objBaseCurrency.CurrencySymbol, "'", "''") & "' AND TXT_CURR_SYM='" & Replace(objCurrency.CurrencySymbol, "'", "''") & "'"
            dTable = objDO.getSQLDataRow(strSQL)
            If dTable IsNot Nothing Then
                dblExchangeRate = IIf(IsDBNull(dTable("NUM_CURR_RATE")), 0, dTable("NUM_CURR_RATE"))
                dblExchangeRateInverse = IIf(IsDBNull(dTable("NUM_CURR_RATE_INVERSE")), 0, dTable("NUM_CURR_RATE_INVERSE"))
            Else
                objResult.ErrorText = "No Record found."
            End If

            objResult.ExchangeRate = dblExchangeRate
            objResult.ExchangeRateInverse = dblExchangeRateInverse
        Catch ex As Exception
            objResult.ErrorText = ex.Message
        Finally
            objDO = Nothing
        End Try
        Return objResult
    End Function

    ''' <summary>
    ''' Historical counterpart of GetExchangeRate. It picks the newest log row inserted before
    ''' objDate, exactly as ConvertCurrencyLog does.
    ''' </summary>
    Friend Function GetExchangeRateLog(ByVal objBaseCurrency As Currency, ByVal objCurrency As Currency, ByVal objDate As Date) As GeneralServiceResult
        Dim objDO As New DbUtility.DataObjectClass
        Dim dTable As DataRow
        Dim strSQL As String
        Dim objResult As New GeneralServiceResult
        Dim dblExchangeRate As Double
        Dim dblExchangeRateInverse As Double

        objResult.BaseCurrency = SetCurrencyDetails(objBaseCurrency)
        objResult.Currency = SetCurrencyDetails(objCurrency)
        dblExchangeRate = 0
        dblExchangeRateInverse = 0
        Try
            ' The date is formatted under the thread culture set by the constructors. Under en-US,
            ' / and tt give the slash separator and the AM or PM that the DD/MM/YYYY HH:MI:SS AM
            ' mask expects, and hh is the 12-hour clock that matches HH in that mask.
            strSQL = "SELECT NUM_CURR_RATE,NUM_CURR_RATE_INVERSE FROM(SELECT NUM_CURR_RATE,NUM_CURR_RATE_INVERSE " & _
                "FROM CONFSYS.CNFGTR_FOREX_RATE_MSTR_LOG WHERE TXT_CURR_BASE_SYM='" & _
                Replace(objBaseCurrency.CurrencySymbol, "'", "''") & "' AND TXT_CURR_SYM='" & _
                Replace(objCurrency.CurrencySymbol, "'", "''") & "' AND TO_DATE( '" & objDate.ToString("dd/MM/yyyy hh:mm:ss tt") & "', 'DD/MM/YYYY HH:MI:SS AM')" & _
                " > DAT_CURR_INSERT_DATE" & _
                " ORDER BY DAT_CURR_INSERT_DATE DESC)WHERE ROWNUM=1"
            dTable = objDO.getSQLDataRow(strSQL)
            If dTable IsNot Nothing Then
                dblExchangeRate = IIf(IsDBNull(dTable("NUM_CURR_RATE")), 0, dTable("NUM_CURR_RATE"))
                dblExchangeRateInverse = IIf(IsDBNull(dTable("NUM_CURR_RATE_INVERSE")), 0, dTable("NUM_CURR_RATE_INVERSE"))
            Else
                objResult.ErrorText = "No Record found."
            End If

            objResult.ExchangeRate = dblExchangeRate
            objResult.ExchangeRateInverse = dblExchangeRateInverse
        Catch ex As Exception
            objResult.ErrorText = ex.Message
        Finally
            objDO = Nothing
        End Try
        Return objResult
    End Function

    ''' <summary>
    ''' Completes a Currency. An empty or Nothing symbol is first replaced by GetBaseCurrencySymbol
    ''' of a new GeneralService, then TXT_CURR_NAME and TXT_CURR_DISP_SYM are read for that symbol,
    ''' with DBNull becoming an empty string. Errors are swallowed, an unknown symbol leaves name
    ''' and display symbol as they were, and objCurrency is returned in every case.
    ''' </summary>
    Private Function SetCurrencyDetails(ByVal objCurrency As Currency) As Currency
        Dim objDO As New DbUtility.DataObjectClass
        Dim dTable As DataRow
        Dim strSQL As String

        Try
            ' Nothing and an empty string are tested separately, and both lead to the base symbol.
            If objCurrency.CurrencySymbol Is Nothing Then
                objCurrency.CurrencySymbol = New GeneralService().GetBaseCurrencySymbol()
            ElseIf objCurrency.CurrencySymbol = "" Then
                objCurrency.CurrencySymbol = New GeneralService().GetBaseCurrencySymbol()
            End If
            strSQL = "SELECT TXT_CURR_NAME,TXT_CURR_DISP_SYM FROM CONFSYS.CNFGTR_FOREX_CURRENCY_MSTR WHERE TXT_CURR_SYM = '" & Replace(objCurrency.CurrencySymbol, "'", "''") & "'"
            dTable = objDO.getSQLDataRow(strSQL)
            If dTable IsNot Nothing Then
                objCurrency.CurrencyName = IIf(IsDBNull(dTable("TXT_CURR_NAME")), "", dTable("TXT_CURR_NAME"))
                objCurrency.CurrencyDisplaySymbol = IIf(IsDBNull(dTable("TXT_CURR_DISP_SYM")), "", dTable("TXT_CURR_DISP_SYM"))
            End If
        Catch ex As Exception
        Finally
            objDO = Nothing
        End Try
        Return objCurrency
    End Function

    ''' <summary>
    ''' Returns every rate row whose TXT_CURR_BASE_SYM equals TargetCurrency. That column is aliased
    ''' as target, TXT_CURR_SYM as base, and the inverse rate is rounded by Oracle to two decimals,
    ''' so 83.4567 becomes 83.46. Any error returns Nothing instead of a table.
    ''' </summary>
    Friend Function GetCurrencyExRate(ByVal TargetCurrency As String) As DataTable


        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim obDB As New DbUtility.DataObjectClass

        Try
            strSQL = "select TXT_CURR_BASE_SYM as target,TXT_CURR_SYM as base,round(NUM_CURR_RATE_INVERSE,2) as rate" & _
                " from confsys.CNFGTR_FOREX_RATE_MSTR" & _
                " where TXT_CURR_BASE_SYM='" & Replace(TargetCurrency, "'", "''") & "'"


            dt = obDB.getSQLDataTable(strSQL)
        Catch ex As Exception
            dt = Nothing
        End Try
        Return dt


    End Function

    ''' <summary>
    ''' Builds one LOVDetails for each list-of-values control of the product whose top node matches
    ''' strProductIndex, in node name order. For each one, two further queries collect the LOV's
    ''' input parameters and its output columns. No matching rows returns Nothing, and an exception
    ''' at any point discards everything built so far and also returns Nothing.
    ''' </summary>
    Friend Function GetLOVDetails(ByVal strProductIndex As String) As LOVDetails()
        Dim objLOVDetails As LOVDetails() = Nothing
        Dim strSQL As String
        Dim dTable As DataTable
        Dim objDO As DbUtility.DataObjectClass
        Dim dTable1 As DataTable
        Dim objDO1 As DbUtility.DataObjectClass
        Dim dTable2 As DataTable
        Dim objDO2 As DbUtility.DataObjectClass
        Try
            dTable = New DataTable
            objDO = New DbUtility.DataObjectClass

            ''Getting LOV Properties List - Starts Here
            strSQL = "SELECT A.NODENAME, A.NODEINDX AS NODEINDX, B.LOVINDX AS LOVINDX,C.NULLALLOWED AS NODEOPTIONAL ,D.PARENTINDX,MSTR.NODENAME AS PARENTNODENAME" & _
                " FROM CONFSYS.CNFGTR_NODE_MSTR A, CONFSYS.CNFGTR_MAP_LOV B, CONFSYS.CNFGTR_NODE_DTLS C,CONFSYS.CNFGTR_NODE_MAP D,CNFGTR_NODE_MSTR MSTR" & _
                " WHERE (A.NODEINDX = SUBSTR (B.CTRLINDX, 0, 7))" & _
                " AND cnfgtr_gettopnode (SUBSTR (B.CTRLINDX, 0, 7)) = '" & Replace(strProductIndex, "'", "''") & "'" & _
                " AND D.NODEINDX = A.NODEINDX AND D.PARENTINDX = MSTR.NODEINDX" & _
                " AND C.PROPINDX = B.CTRLINDX ORDER BY A.NODENAME "
            ' Oracle treats SUBSTR position 0 as 1, so the first seven characters of a control
            ' index name its node. The join to CNFGTR_NODE_MAP and the second node-master alias
            ' supply the parent node name.
            dTable = objDO.getSQLDataTable(strSQL)
            If dTable IsNot Nothing AndAlso dTable.Rows.Count > 0 Then
                ReDim objLOVDetails(dTable.Rows.Count - 1)
                For i As Integer = 0 To dTable.Rows.Count - 1
                    Dim objLOVDetail As New LOVDetails
                    objLOVDetail.LOVIndex = IIf(IsDBNull(dTable.Rows(i)("lovindx")), "", dTable.Rows(i)("lovindx").ToString)
                    objLOVDetail.NodeIndex = IIf(IsDBNull(dTable.Rows(i)("nodeindx")), "", dTable.Rows(i)("nodeindx").ToString)
                    objLOVDetail.NodeName = IIf(IsDBNull(dTable.Rows(i)("nodename")), "", dTable.Rows(i)("nodename").ToString)

                    ' NodeMandatory is the negation of NULLALLOWED, and a null flag counts as not
                    ' mandatory.
                    If Not IsDBNull(dTable.Rows(i)("NODEOPTIONAL")) Then
                        objLOVDetail.NodeMandatory = Not CBool(dTable.Rows(i)("NODEOPTIONAL"))
                    Else
                        objLOVDetail.NodeMandatory = False
                    End If

                    Dim strParentNodeName As String = String.Empty
                    Dim strNodeOptional As String
                    If Not IsDBNull(dTable.Rows(i)("PARENTNODENAME")) Then
                        strParentNodeName = dTable.Rows(i)("PARENTNODENAME")
                    End If

                    If Not IsDBNull(dTable.Rows(i)("NODEOPTIONAL")) Then
                        If CBool(dTable.Rows(i)("NODEOPTIONAL")) Then
                            strNodeOptional = String.Empty
                        Else
                            strNodeOptional = "_Mandatary"
                        End If
                    Else
                        strNodeOptional = String.Empty
                    End If

                    ' Joins Prop, the parent node name, an underscore, the node name and a suffix.
                    ' For example, parent Vehicle and node Make with NULLALLOWED false give
                    ' PropVehicle_Make_Mandatary and method MakeLOV_GetData, while a null parent
                    ' gives Prop_Make. The input and output parameter names below are built the
                    ' same way, so a change here must be repeated there.
                    objLOVDetail.ServicePropertyName = "Prop" & strParentNodeName & "_" & dTable.Rows(i)("nodename").ToString & strNodeOptional
                    objLOVDetail.ServiceMethodName = dTable.Rows(i)("nodename").ToString & "LOV_GetData"


                    'Getting LOV Input Params list - starts here
                    dTable1 = New DataTable
                    objDO1 = New DbUtility.DataObjectClass
                    ' T2 lists every parameter of the SQL behind this LOV, and the right outer
                    ' join keeps each one. T1 adds node columns only for parameters mapped through
                    ' CNFGTR_SQLPARAMS_PROP_MAP to this node's controls. A row with a nodeindx is
                    ' therefore an input bound to a node property, and a row without one is a
                    ' search parameter.
                    strSQL = "SELECT T1.NODEINDX, T1.NODENAME, T1.PARENTNODENAME, T2.TXT_PARAM_NAME,T1.NODEOPTIONAL FROM (" & _
                                "SELECT B.NODEINDX, B.NODENAME, C.TXT_PARAM_NAME, C.SQLINDX,D.PARENTINDX, MSTR.NODENAME AS PARENTNODENAME,E.NULLALLOWED AS NODEOPTIONAL " & _
                                "FROM CNFGTR_SQLPARAMS_PROP_MAP A, CNFGTR_NODE_MSTR B," & _
                                    " CNFGTR_SQL_PARAMS C, CNFGTR_NODE_MAP D, CNFGTR_NODE_MSTR MSTR, CNFGTR_NODE_DTLS E" & _
                                    " WHERE CNFGTR_GETTOPNODE (B.NODEINDX) = '" & Replace(strProductIndex, "'", "''") & "'" & _
                                    " AND SUBSTR (A.PROPINDX, 0, 7) = B.NODEINDX" & _
                                    " AND A.SQLINDX = (SELECT D.SQLINDX FROM CNFGTR_LOV_DTLS D" & _
                                        " WHERE D.LOVINDX = '" & dTable.Rows(i)("LOVINDX").ToString & "' AND ROWNUM = 1)" & _
                                    " AND A.SQLINDX = C.SQLINDX AND A.SERIAL = C.NUM_PARAM_NUMBER" & _
                                    " AND A.MAPPEDCONTROL = '" & dTable.Rows(i)("NODEINDX").ToString & "CTRLS'" & _
                                    " AND E.NODEINDX = B.NODEINDX AND E.PROPINDX = A.PROPINDX AND D.NODEINDX = B.NODEINDX AND D.PARENTINDX = MSTR.NODEINDX ORDER BY C.NUM_PARAM_NUMBER) T1 " & _
                                    "RIGHT OUTER JOIN (SELECT TXT_PARAM_NAME,SQLINDX FROM " & _
                                "(SELECT C.TXT_PARAM_NAME,C.SQLINDX FROM CNFGTR_SQL_PARAMS C WHERE C.SQLINDX = " & _
                                "(SELECT D.SQLINDX FROM CNFGTR_LOV_DTLS D WHERE D.LOVINDX = '" & dTable.Rows(i)("LOVINDX").ToString & "' AND ROWNUM = 1) ORDER BY C.NUM_PARAM_NUMBER)) T2 ON " & _
                                "T1.SQLINDX = T2.SQLINDX AND T1.TXT_PARAM_NAME = T2.TXT_PARAM_NAME "


                    ' Rows with a node index go into four parallel arrays that share
                    ' intIPParamIndex, and the rest go into SearchParameterNames with their own
                    ' counter. Each array grows by one per row through ReDim Preserve, so an array
                    ' with no entries is never allocated here.
                    dTable1 = objDO1.getSQLDataTable(strSQL)
                    If dTable1 IsNot Nothing AndAlso dTable1.Rows.Count > 0 Then
                        Dim intSearchParamIndex As Integer = 0
                        Dim intIPParamIndex As Integer = 0
                        Dim j As Integer
                        For j = 0 To dTable1.Rows.Count - 1
                            If Not IsDBNull(dTable1.Rows(j)("nodeindx")) Then
                                ReDim Preserve objLOVDetail.InputNodeIndexes(intIPParamIndex)
                                ReDim Preserve objLOVDetail.InputNodeNames(intIPParamIndex)
                                ReDim Preserve objLOVDetail.InputParameterNames(intIPParamIndex)
                                ReDim Preserve objLOVDetail.IPParamsServicePropNames(intIPParamIndex)

                                objLOVDetail.InputNodeIndexes(intIPParamIndex) = dTable1.Rows(j)("nodeindx")
                                objLOVDetail.InputNodeNames(intIPParamIndex) = dTable1.Rows(j)("nodename")
                                objLOVDetail.InputParameterNames(intIPParamIndex) = dTable1.Rows(j)("txt_param_name")

                                Dim strIPParentNodeName As String = String.Empty
                                Dim strIPNodeOptional As String
                                If Not IsDBNull(dTable1.Rows(j)("PARENTNODENAME")) Then
                                    strIPParentNodeName = dTable1.Rows(j)("PARENTNODENAME")
                                End If

                                If Not IsDBNull(dTable1.Rows(j)("NODEOPTIONAL")) Then
                                    If CBool(dTable1.Rows(j)("NODEOPTIONAL")) Then
                                        strIPNodeOptional = String.Empty
                                    Else
                                        strIPNodeOptional = "_Mandatary"
                                    End If
                                Else
                                    strIPNodeOptional = String.Empty
                                End If

                                objLOVDetail.IPParamsServicePropNames(intIPParamIndex) = "Prop" & strIPParentNodeName & "_" & dTable1.Rows(j)("nodename").ToString & strIPNodeOptional

                                intIPParamIndex = intIPParamIndex + 1
                            Else
                                ReDim Preserve objLOVDetail.SearchParameterNames(intSearchParamIndex)
                                objLOVDetail.SearchParameterNames(intSearchParamIndex) = dTable1.Rows(j)("txt_param_name")
                                intSearchParamIndex = intSearchParamIndex + 1
                            End If
                        Next
                    End If
                    'Getting LOV Input Params list - ends here

                    'Getting LOV Output Params list - starts here
                    dTable2 = New DataTable
                    objDO2 = New DbUtility.DataObjectClass

                    ' The right outer join on CAPTION keeps every return column of the LOV. T1
                    ' adds node details only where the return control's first seven characters
                    ' match a node that has a parent and a details row. The outer query has no
                    ' ORDER BY, so row order is whatever the database returns.
                    strSQL = "SELECT T1.SERIALNO,T1.NODEINDX,T1.NODENAME,T2.CAPTION,T2.CTRLINDX,T1.PARENTNODENAME,T1.NODEOPTIONAL FROM (SELECT SERIALNO,B.NODENAME,B.NODEINDX,A.CAPTION,A.CTRLINDX,C.PARENTINDX, MSTR.NODENAME AS PARENTNODENAME,D.NULLALLOWED AS NODEOPTIONAL " & _
                                "FROM CNFGTR_LOV_RET_CTRL_MAP A, CNFGTR_NODE_MSTR B,CNFGTR_NODE_MAP C,CNFGTR_NODE_MSTR MSTR, CNFGTR_NODE_DTLS D" & _
                                " WHERE LOVINDX='" & dTable.Rows(i)("lovindx").ToString & "'" & _
                                " AND  SUBSTR(A.CTRLINDX, 0, 7) = B.NODEINDX AND  C.PARENTINDX = MSTR.NODEINDX AND C.NODEINDX = B.NODEINDX AND D.PROPINDX = A.CTRLINDX ORDER BY SERIALNO) T1 " & _
                                "RIGHT OUTER JOIN (SELECT A.CAPTION ,A.CTRLINDX FROM CNFGTR_LOV_RET_CTRL_MAP A WHERE LOVINDX='" & dTable.Rows(i)("lovindx").ToString & "' ORDER BY SERIALNO) T2 ON" & _
                                " T1.CAPTION = T2.CAPTION "

                    dTable2 = objDO2.getSQLDataTable(strSQL)
                    If dTable2 IsNot Nothing AndAlso dTable2.Rows.Count > 0 Then
                        ' OutputCaptions gets one entry per row at index k. The four node arrays
                        ' use their own counter and skip rows without a node, so a caption's index
                        ' matches a node entry's index only when every row has a node. SERIALNO is
                        ' kept in OPParamsServicePropIndexes for each node entry.
                        ReDim objLOVDetail.OutputCaptions(dTable2.Rows.Count - 1)
                        Dim intOutputParamIndex As Integer = 0
                        For k As Integer = 0 To dTable2.Rows.Count - 1
                            If Not IsDBNull(dTable2.Rows(k)("nodeindx")) Then
                                ReDim Preserve objLOVDetail.OutputNodeIndexesAssociatedWithCtrls(intOutputParamIndex)
                                ReDim Preserve objLOVDetail.OutputNodeNamesAssociatedWithCtrls(intOutputParamIndex)
                                ReDim Preserve objLOVDetail.OPParamsServicePropNames(intOutputParamIndex)
                                ReDim Preserve objLOVDetail.OPParamsServicePropIndexes(intOutputParamIndex)

                                objLOVDetail.OutputNodeIndexesAssociatedWithCtrls(intOutputParamIndex) = dTable2.Rows(k)("nodeindx")
                                objLOVDetail.OutputNodeNamesAssociatedWithCtrls(intOutputParamIndex) = dTable2.Rows(k)("nodename")

                                Dim strOPParentNodeName As String = String.Empty
                                Dim strOPNodeOptional As String
                                If Not IsDBNull(dTable2.Rows(k)("PARENTNODENAME")) Then
                                    strOPParentNodeName = dTable2.Rows(k)("PARENTNODENAME")
                                End If

                                If Not IsDBNull(dTable2.Rows(k)("NODEOPTIONAL")) Then
                                    If CBool(dTable2.Rows(k)("NODEOPTIONAL")) Then
                                        strOPNodeOptional = String.Empty
                                    Else
                                        strOPNodeOptional = "_Mandatary"
                                    End If
                                Else
                                    strOPNodeOptional = String.Empty
                                End If

                                objLOVDetail.OPParamsServicePropNames(intOutputParamIndex) = "Prop" & strOPParentNodeName & "_" & dTable2.Rows(k)("nodename").ToString & strOPNodeOptional
                                objLOVDetail.OPParamsServicePropIndexes(intOutputParamIndex) = Convert.ToInt32(dTable2.Rows(k)("SERIALNO"))

                                intOutputParamIndex = intOutputParamIndex + 1
                            End If
                            objLOVDetail.OutputCaptions(k) = If(IsDBNull(dTable2.Rows(k)("CAPTION")), String.Empty, CStr(dTable2.Rows(k)("CAPTION")))
                        Next
                    End If
                    'Getting LOV Output Params list - ends here

                    objLOVDetails(i) = objLOVDetail
                Next
            End If
        Catch ex As Exception
            ' Nothing is returned instead of a partly filled array, even when only the last LOV
            ' failed.
            objLOVDetails = Nothing
        Finally
            dTable = Nothing
            dTable1 = Nothing
            dTable2 = Nothing
            objDO = Nothing
            objDO1 = Nothing
            objDO2 = Nothing
        End Try
        Return objLOVDetails
    End Function

    ''' <summary>
    ''' Joins the transaction time, user ID and transaction type with no separator and passes the
    ''' text to HCodeDll.HashClass.HCode. Inputs that join to the same text, such as 12 with 3 and 1
    ''' with 23, therefore give the same ID. On an exception the ID is Nothing and the ByRef
    ''' strErrMsg receives the message; on success strErrMsg is left untouched.
    ''' </summary>
    Friend Function GetTransactionID(ByVal StrLVTransTime As String, ByVal strLVUserID As String, ByVal strLVTransactionType As String, ByRef strErrMsg As String) As String
        Dim strTransactionID As String
        Try
            strTransactionID = HCodeDll.HashClass.HCode(StrLVTransTime & strLVUserID & strLVTransactionType)
        Catch ex As Exception
            strTransactionID = Nothing
            strErrMsg = ex.Message
        End Try
        Return strTransactionID
    End Function

    ''' <summary>
    ''' Returns the policy number text of a proposal. It returns an empty string when the proposal
    ''' number is Nothing or blank, when the table is Nothing, or when anything throws.
    ''' </summary>
    Friend Function GetProposalPolicyNo(ByVal strLVProposalNo As String) As String
        Dim dtDetails As DataTable
        Dim dacObj As New DbUtility.DataObjectClass
        Dim strQuery As String
        Dim strPolicyNo As String
        Try
            If IsNothing(strLVProposalNo) = False AndAlso strLVProposalNo.Trim <> "" Then
                strQuery = "select nvl(txt_policy_no_char,'') PolicyNo from gen_prop_information_tab where num_reference_number = '" & Replace(strLVProposalNo.Trim, "'", "''") & "'"
                dtDetails = dacObj.getSQLDataTable(strQuery)
                If IsNothing(dtDetails) = False Then
                    ' With no rows Rows(0) throws, and a NULL in the first column makes the String
                    ' conversion of DBNull throw. Both cases come back as an empty string through
                    ' the Catch.
                    strPolicyNo = CType(dtDetails.Rows(0)(0), String)
                    Return strPolicyNo
                Else
                    Return ""
                End If

            Else
                Return ""
            End If

        Catch ex As Exception
            Return ""
        Finally
            dacObj = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Searches proposals of one product that have a policy number, are active, are not quotes and
    ''' whose workflow is complete, matching proposal number, date and policy number each as a
    ''' prefix. ProductIndex is required and uppercased, and a blank one returns at once with
    ''' ErrorText. Nothing for any other filter becomes an empty string, which turns into LIKE '%'.
    ''' </summary>
    Friend Function GetWorkFlowPolicyLOV(ByVal ProductIndex As String, ByVal ProposalNo As String, ByVal ProposalDate As String, ByVal PolicyNo As String) As GeneralServiceResult
        Dim strSQL As String
        Dim dTable As New DataTable
        Dim objDO As New DbUtility.DataObjectClass
        Dim arrProposal() As clsProposalData
        Dim objResult As New GeneralServiceResult

        If IsNothing(ProductIndex) = False AndAlso ProductIndex.Trim <> "" Then
            ProductIndex = ProductIndex.Trim
        Else
            objResult.ErrorText = "Invalid ProductIndex."
            Return objResult
        End If

        If IsNothing(ProposalNo) = True Then ProposalNo = ""
        If IsNothing(ProposalDate) = True Then ProposalDate = ""
        If IsNothing(PolicyNo) = True Then PolicyNo = ""

        Try
            ' ROWNUM <= 30 caps the result with no ORDER BY, so which 30 rows come back is up to
            ' the database. LIKE never matches NULL, so rows whose policy number or reference date
            ' is NULL are left out even when that filter is blank. The vbTab characters only act
            ' as whitespace in the SQL.
            strSQL = " SELECT A.NUM_REFERENCE_NUMBER, TO_CHAR (A.DAT_REFERENCE_DATE), A.TXT_CUSTOMER_NAME, A.TXT_POLICY_NO_CHAR, A.TXT_COVERNOTE_NO " & _
                    "FROM GEN_PROP_INFORMATION_TAB A, CNFGTR_D_ALL_TRANSACTIONS B,WORKFLOW_LINKID_MAPPING C,WORKFLOW_STATE_MASTER D,WORKFLOW_TRANSACTION E " & _
                    "WHERE A.NUM_REFERENCE_NUMBER = B.TRANS_ID AND A.NUM_POLCIY_NO <> 0" & _
                    " AND (A.NUM_REFERENCE_NUMBER LIKE '" & Replace(ProposalNo.Trim, "'", "''") & "%'" & _
                    vbTab & "AND A.DAT_REFERENCE_DATE LIKE '" & Replace(ProposalDate.Trim, "'", "''") & "%'" & _
                    vbTab & "AND A.TXT_POLICY_NO_CHAR LIKE '" & Replace(PolicyNo.Trim, "'", "''") & "%') AND A.TXT_PRODUCT_INDEX = '" & Replace(UCase(ProductIndex), "'", "''") & "' AND B.STATUS <> 'QUOTE'" & _
                    " AND B.ACTIVE_FLAG = 'A' AND A.TXT_ACTIVE_FLAG = 'YES' AND C.TXT_LINK_ID = to_char(A.NUM_REFERENCE_NUMBER)" & _
                    " AND C.TXT_LINK_ID_STATE = D.TXT_STATE_ID" & _
                    " AND D.TXT_THRU_PROD_CONFIG = 1" & _
                    " AND C.TXT_WORKFLOW_GUID = E.TXT_WF_TRANS_ID" & _
                    " AND E.TXT_WORKFLOW_COMPLETE = 1 AND ROWNUM <= 30"

            dTable = objDO.getSQLDataTable(strSQL)

            ' Proposal number, date and customer name are converted directly, so a DBNull in any
            ' of them throws and ends in ErrorText, while policy number and cover note may be
            ' null. With no rows ProposalLOV stays unset and ErrorText stays empty.
            If IsNothing(dTable) = False AndAlso dTable.Rows.Count > 0 Then
                ReDim arrProposal(dTable.Rows.Count - 1)
                For i As Integer = 0 To dTable.Rows.Count - 1
                    Dim objproposal As New clsProposalData

                    objproposal.ProposalNo = CType(dTable.Rows(i)(0), String)
                    objproposal.ProposalDate = CType(dTable.Rows(i)(1), String)
                    objproposal.CustomerName = CType(dTable.Rows(i)(2), String)

                    If (IsDBNull(dTable.Rows(i)(3)) = False) Then
                        objproposal.PolicyNo = CType(dTable.Rows(i)(3), String)
                    End If
                    If (IsDBNull(dTable.Rows(i)(4)) = False) Then
                        objproposal.CoverNote = CType(dTable.Rows(i)(4), String)
                    End If

                    arrProposal(i) = objproposal
                Next
                objResult.ProposalLOV = arrProposal
            End If
            Return objResult
        Catch ex As Exception
            objResult.ErrorText = ex.Message
            Return objResult
        Finally
            objDO = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns the decoded workflow message for a GUID. It returns Nothing when the GUID is Nothing
    ''' or blank, or when the stored message is Nothing or blank.
    ''' </summary>
    Friend Function GetWorkFlowMessageHtml(ByVal WorkFlowGUID As String) As String
        Dim Html As String

        If IsNothing(WorkFlowGUID) = False AndAlso WorkFlowGUID.Trim <> "" Then
            ' The message is fetched outside any Try, so a failing DataAccessClass call throws to
            ' the caller.
            Dim objWF As New DbUtility.DataAccessClass
            Html = objWF.cfGetWorkFlowMessage(WorkFlowGUID)
            If IsNothing(Html) = False AndAlso Html.Trim <> "" Then
                ' The URL decoding must come first. For example, "%26lt%3Bb%26gt%3B" becomes
                ' "&lt;b&gt;" and then "<b>". In the reverse order the entities would survive
                ' as "&lt;b&gt;". UrlDecode also turns "+" into a space.
                Html = HttpUtility.UrlDecode(Html)
                Html = System.Web.HttpUtility.HtmlDecode(Html)
                Return Html
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Returns Nothing unless three things hold: the GUID is non-blank, its decoded message is
    ''' non-blank, and GenerateWFMessageList yields at least one entry. Only then is a result
    ''' created, carrying the helper with its list. No ErrorText is ever set here, so callers must
    ''' test the result for Nothing.
    ''' </summary>
    Friend Function GetWorkFlowMessageList(ByVal WorkFlowGUID As String) As GeneralServiceResult
        Dim objServiceResult As GeneralServiceResult = Nothing
        If IsNothing(WorkFlowGUID) = False AndAlso WorkFlowGUID.Trim <> "" Then
            Dim strMessageHtml As String = GetWorkFlowMessageHtml(WorkFlowGUID)
            If IsNothing(strMessageHtml) = False AndAlso strMessageHtml.Trim <> "" Then
                Dim objConfWFHelper As New ConfWFHelper
                objConfWFHelper.WFMessageList = objConfWFHelper.GenerateWFMessageList(strMessageHtml)
                If IsNothing(objConfWFHelper.WFMessageList) = False AndAlso objConfWFHelper.WFMessageList.Count > 0 Then
                    objServiceResult = New GeneralServiceResult
                    objServiceResult.ConfWFHelper = objConfWFHelper
                End If

            End If
        End If

        Return objServiceResult
    End Function

    ''' <summary>
    ''' Treats the MULTIUI_UNDERWRITING parameter as encrypted text only when it is exactly 12
    ''' characters long. A missing row, a null or any other length keeps the default NO, so the
    ''' result is False. True needs decrypted text equal to YES under the default binary comparison.
    ''' Database and decryption errors are not caught and reach the caller.
    ''' </summary>
    Friend Function IsMultiUIEnabled() As Boolean
        Dim strMultiUIEnabled As String = "NO"
        Dim dtrMultiUIEnabled As DataRow
        Dim strSQL As String = "SELECT param_value from confsys.cnfgtr_parameter_table where param_code='MULTIUI_UNDERWRITING'"

        dtrMultiUIEnabled = New DbUtility.DataObjectClass().getSQLDataRow(strSQL)
        ' AndAlso stops at the first failing test, so a missing row or a DBNull is never converted
        ' to a string.
        If Not IsNothing(dtrMultiUIEnabled) AndAlso Not IsDBNull(dtrMultiUIEnabled(0)) AndAlso dtrMultiUIEnabled(0).ToString.Length = 12 Then
            strMultiUIEnabled = New passwordUtility.Class1().DecryptText("<DECRYPTION_KEY>", "<DECRYPTION_IV>", CStr(dtrMultiUIEnabled(0)))
        End If

        Return strMultiUIEnabled = "YES"
    End Function

    ''' <summary>
    ''' Parses a product error string into display lines. Records are separated by &lt;#&gt; and
    ''' fields within a record by &lt;*&gt;, each field written as KEY&lt;~&gt;value, for example
    ''' PRODCODE&lt;~&gt;P1&lt;*&gt;MSGID&lt;~&gt;M5&lt;*&gt;DefVal&lt;~&gt;10. Only input that
    ''' splits into two or more records is parsed. Anything else, or input where no record produces
    ''' a line, is returned unchanged.
    ''' </summary>
    Friend Function GetFormattedProductMessage(ByVal errorString As String) As String
        Dim ProductCode As String = Nothing
        Dim ErrorType As String = Nothing
        Dim DataTYPE As String = Nothing
        Dim Msgid As String = Nothing
        Dim Errmsg As String = Nothing
        Dim ErrMsgId As String = Nothing
        Dim ParamsInfo As String = Nothing
        Dim DefByUserValues As String = Nothing
        Dim strLVReturnMessage As String = Nothing
        Dim ConError As New DbUtility.clsConfExHandlingBL
        Dim drConErrors() As DataRow = Nothing
        Dim ErrArr As Array = Split(errorString, "<#>")
        Dim ErrfieldsArray As Array
        If (IsNothing(ErrArr) = False) Then
            If (ErrArr.Length() > 1) Then
                For i As Integer = 0 To ErrArr.Length() - 1
                    ErrfieldsArray = Split(ErrArr(i), "<*>")
                    If IsNothing(ErrfieldsArray) = False Then
                        If ErrfieldsArray.Length() > 1 Then
                            For j As Integer = 0 To ErrfieldsArray.Length() - 1
                                ' Keys are found with case-sensitive Contains, and the value is
                                ' the text after the first <~>, so a field such as PRODCODE<~>
                                ' gives an empty value. Product code, type, data type, form or
                                ' service name and default values keep the last value seen in the
                                ' record.
                                If ErrfieldsArray(j).ToString.Contains("PRODCODE<~>") Then
                                    ProductCode = Split(ErrfieldsArray(j), "<~>")(1).ToString
                                End If
                                If ErrfieldsArray(j).ToString.Contains("EXTYPE<~>") Then
                                    ErrorType = Split(ErrfieldsArray(j), "<~>")(1).ToString
                                End If
                                If ErrfieldsArray(j).ToString.Contains("DATATYPE<~>") Then
                                    DataTYPE = Split(ErrfieldsArray(j), "<~>")(1).ToString
                                End If
                                ' Message IDs accumulate comma-separated within a record, and an
                                ' ID already contained in the list is skipped by jumping to APD3.
                                ' Because Contains tests substrings, M1 is also skipped once M12
                                ' is present. The first ID is assigned directly because Nothing
                                ' compares equal to an empty string in VB.
                                If ErrfieldsArray(j).ToString.Contains("MSGID<~>") Then
                                    If Not IsNothing(Msgid) Then
                                        If IsNothing(Msgid) OrElse Msgid.Contains(Split(ErrfieldsArray(j), "<~>")(1).ToString) Then
                                            GoTo APD3
                                        End If
                                    End If
                                    If (Msgid = "") Then
                                        Msgid = Split(ErrfieldsArray(j), "<~>")(1).ToString
                                    Else
                                        Msgid = Msgid & "," & Split(ErrfieldsArray(j), "<~>")(1).ToString
                                    End If
                                End If
APD3:                               If ErrfieldsArray(j).ToString.Contains("FRMNAME<~>") Or ErrfieldsArray(j).ToString.Contains("SRVNAME<~>") Then
                                    ParamsInfo = Split(ErrfieldsArray(j), "<~>")(1).ToString
                                End If

                                ' Error texts are concatenated with no separator, and a text
                                ' already contained in the accumulated message is skipped through
                                ' APD1. Error message IDs are joined with a colon and are not
                                ' de-duplicated.
                                If ErrfieldsArray(j).ToString.Contains("Error<~>") Then
                                    If Not IsNothing(Errmsg) Then
                                        If IsNothing(Errmsg) OrElse Errmsg.Contains(Split(ErrfieldsArray(j), "<~>")(1).ToString) Then
                                            GoTo APD1
                                        End If
                                    End If
                                    If (Errmsg = "") Then
                                        Errmsg = Split(ErrfieldsArray(j), "<~>")(1).ToString
                                    Else
                                        Errmsg = Errmsg & Split(ErrfieldsArray(j), "<~>")(1).ToString
                                    End If
                                End If
APD1:                               If ErrfieldsArray(j).ToString.Contains("ErrMsgID<~>") Then
                                    If (ErrMsgId = "") Then
                                        ErrMsgId = Split(ErrfieldsArray(j), "<~>")(1).ToString
                                    Else
                                        ErrMsgId = ErrMsgId & ":" & Split(ErrfieldsArray(j), "<~>")(1).ToString
                                    End If
                                End If

                                If ErrfieldsArray(j).ToString.Contains("DefVal<~>") Then
                                    DefByUserValues = Split(ErrfieldsArray(j), "<~>")(1).ToString
                                End If

                            Next
                        End If
                    End If
                    ' The lookup runs once per record, even for a record with a single field,
                    ' using whatever keys that record set. A returned row gives column 0, a colon,
                    ' the message IDs, then column 1 with its [@%] placeholders filled. With no
                    ' row, the record's own Error text is used, prefixed by its ErrMsgID, and a
                    ' record with neither adds nothing.
                    drConErrors = ConError.csDisplayMessage(Msgid, ProductCode, DataTYPE, ParamsInfo, ErrorType, ErrMsgId)
                    If IsNothing(drConErrors) = False Then
                        If drConErrors.Length > 0 Then
                            strLVReturnMessage = strLVReturnMessage & drConErrors.GetValue(0)(0) & ":" & Msgid & If(IsDBNull(drConErrors.GetValue(0)(1)), "", SetMessageDefaultValue(drConErrors.GetValue(0)(1), DefByUserValues)) & vbCrLf
                        Else
                            If Errmsg <> "" Then
                                strLVReturnMessage = strLVReturnMessage & ErrMsgId & ":" & SetMessageDefaultValue(Errmsg, DefByUserValues) & vbCrLf
                            End If
                        End If
                    Else
                        If Errmsg <> "" Then
                            strLVReturnMessage = strLVReturnMessage & ErrMsgId & ":" & SetMessageDefaultValue(Errmsg, DefByUserValues) & vbCrLf
                        End If
                    End If
                    ' Every key is reset, so nothing carries over from one record to the next.
                    ProductCode = Nothing
                    ErrorType = Nothing
                    DataTYPE = Nothing
                    Msgid = Nothing
                    Errmsg = Nothing
                    ErrMsgId = Nothing
                    DefByUserValues = Nothing
                    ParamsInfo = Nothing
                Next
            End If
        End If
        ' Trim(ControlChars.Cr) removes carriage-return characters at the two ends only; line
        ' breaks between records stay.
        If Not IsNothing(strLVReturnMessage) Then
            Return strLVReturnMessage.Trim(ControlChars.Cr)
        Else
            Return errorString
        End If
    End Function

    ''' <summary>
    ''' Fills [@%] placeholders left to right with the comma-separated values: Start 1 keeps the
    ''' whole string and Count 1 replaces one placeholder per value. For example, "Between [@%] and
    ''' [@%]" with 5,10 becomes "Between 5 and 10". Extra values are ignored, extra placeholders
    ''' stay, and Nothing for the values returns the message unchanged.
    ''' </summary>
    Private Function SetMessageDefaultValue(ByVal strLVMsg As String, ByVal strLVDefValues As String) As String
        If IsNothing(strLVDefValues) = False Then
            Dim strLVDefArr As Array = strLVDefValues.Split(",")
            If IsNothing(strLVDefArr) = False Then
                For j As Integer = 0 To strLVDefArr.Length() - 1
                    strLVMsg = Replace(strLVMsg, "[@%]", strLVDefArr(j), 1, 1)
                Next
            End If
        End If

        Return strLVMsg
    End Function

    ''' <summary>
    ''' Calls InitiateTransaction on a new DataObjectClass for the reference number and returns the
    ''' numeric result as text, so 42 becomes "42". If anything throws, the empty Catch lets
    ''' execution reach the end of the function without a Return, and the result is Nothing.
    ''' </summary>
    Friend Function InitiateTransaction(ByVal RefNo As String) As String
        Dim strGUID As String = ""
        Dim decIDENT As Decimal = -1
        Dim oDO As DbUtility.DataObjectClass = Nothing
        Try
            oDO = New DbUtility.DataObjectClass()
            ' The conversion to Decimal throws for a value that is not numeric, which also ends in
            ' the Nothing result.
            decIDENT = CType(oDO.InitiateTransaction(RefNo), Decimal)
            Return CType(decIDENT, String)
        Catch ex As Exception
        Finally
            If Not oDO Is Nothing Then
                oDO = Nothing
            End If
        End Try
    End Function

End Class
