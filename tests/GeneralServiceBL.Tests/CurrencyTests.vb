Imports Xunit

' The currency calls of GeneralService over CONFSYS.CNFGTR_FOREX_* (rows of testdb.sql), amounts
' rounded by unit F00006 (2 places).
Public Class CurrencyTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' Only the symbol is set, and the calls below are given nothing more.
    ''' </summary>
    Private Shared Function Cur(ByVal strSymbol As String) As Currency
        Return New Currency With {.CurrencySymbol = strSymbol}
    End Function

    <Fact>
    Public Sub RatesConvertAndNameTheCurrencies()
        Dim objService As New GeneralService()
        Assert.Equal("INR", objService.GetBaseCurrencySymbol())
        Assert.Equal("Rs.", objService.GetBaseCurrencyDisplaySymbol())
        ' GetCurrencyObject returns a Currency whose symbol is Nothing.
        Assert.Null(objService.GetCurrencyObject().CurrencySymbol)

        ' An empty source symbol stands for base INR, and 100.004 rounds to 100.00 at two places.
        ' The Boolean sets the direction: True gives 8345.67, while False uses rate 0.012, so 100
        ' × 0.012 = 1.2.
        Dim objResult As GeneralServiceResult = objService.ConvertCurrency(Cur(""), Cur("USD"), 100.004, True)
        Assert.Equal(100.0, objResult.CurrencyAmount)
        Assert.Equal(8345.67, objResult.CurrencyAmountConverted)
        Assert.Equal("INR", objResult.BaseCurrency.CurrencySymbol)
        Assert.Equal("Indian Rupee", objResult.BaseCurrency.CurrencyName)
        Assert.Equal("$", objResult.Currency.CurrencyDisplaySymbol)
        Assert.Equal(1.2, objService.ConvertCurrency(Cur("INR"), Cur("USD"), 100, False).CurrencyAmountConverted)

        Dim datRate As New Date(2026, 3, 1, 10, 30, 0)
        ' The rate logged at 10:30 on 1 March 2026 is 0.0125, so with True, 100 / 0.0125 = 8000.
        Assert.Equal(8000.0, objService.ConvertCurrencyLog(Cur("INR"), Cur("USD"), 100, True, datRate).CurrencyAmountConverted)
        Assert.Equal(0.012, objService.GetExchangeRate(Cur("INR"), Cur("USD")).ExchangeRate)
        ' Adding six months and 5.25 hours gives 1 September 2026 at 15:45. The latest rate logged
        ' before then has an inverse of 84.75.
        Assert.Equal(0.0125, objService.GetExchangeRateLog(Cur("INR"), Cur("USD"), datRate).ExchangeRate)
        ' An afternoon time (15:45) finds the latest rate logged before it.
        Assert.Equal(84.75, objService.GetExchangeRateLog(Cur("INR"), Cur("USD"), datRate.AddMonths(6).AddHours(5.25)).ExchangeRateInverse)

        ' One rate into INR is expected, with base USD at 83.46.
        Dim dtRates As DataTable = objService.GetExRateForTargetCurrency("INR")
        Assert.Equal(1, dtRates.Rows.Count)
        Assert.Equal("USD", dtRates.Rows(0)("base"))
        Assert.Equal(83.46D, CDec(dtRates.Rows(0)("rate")))
    End Sub

    <Fact>
    Public Sub AnUnknownCurrencyHasNoRate()
        Dim objService As New GeneralService()
        ' An unknown target sets ErrorText and leaves 0 converted instead of throwing. A log
        ' lookup dated before any logged rate fails the same way.
        Dim objResult As GeneralServiceResult = objService.ConvertCurrency(Cur("INR"), Cur("XXX"), 100, False)
        Assert.Equal("No Record found.", objResult.ErrorText)
        Assert.Equal(0.0, objResult.CurrencyAmountConverted)
        Assert.Equal("No Record found.", objService.GetExchangeRateLog(Cur("INR"), Cur("USD"), New Date(2025, 12, 1, 10, 0, 0)).ErrorText)
    End Sub
End Class
