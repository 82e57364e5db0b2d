Imports Xunit

' GetCovernoteDetails and GetQuatationDetails on proposal 918001 of testdb.sql.
Public Class CoverNoteQuotationTests
    Implements IClassFixture(Of TestDatabase)

    <Fact>
    Public Sub CoverNoteDetailsComeFromTheProposal()
        ' Joining the fields with | checks all of them in one comparison. Dates come back day
        ' first, and an empty ErrorMsg means a row was found.
        Dim objResult As GeneralServiceResult = New GeneralService().GetCovernoteDetails("918001")
        Assert.Equal("", objResult.ErrorMsg)
        Dim objCN As clsCovernoteDTLS = objResult.ClsCovernoteDTLS(0)
        Assert.Equal("1197|CN-918|0|02/03/2026|10:00|01/05/2026|Maruti|Private Car Package|Mumbai Fort|A. Kumar",
            String.Join("|", objCN.CUBIC_CAPACITY, objCN.AUTO_COVERNOTE_NO, objCN.MANUAL_COVERNOTE_NO, objCN.DATE_OF_ISSUE, objCN.TIME_OF_ISSUE,
                        objCN.PERIOD_OF_VALIDITY, objCN.VEHICLE_MAKE, objCN.PRODUCT_NAME, objCN.BRANCH_OFFICE_NAME, objCN.NAME_OF_INSURED))
    End Sub

    ' A null amount shows as "/-", as Oracle's || gives it (NONELECTRICAL).
    <Fact>
    Public Sub QuotationDetailsAddUpThePremium()
        ' Amounts carry a /- suffix, and the null NONELECTRICAL amount is the suffix alone. The
        ' paid driver endorsement uses lakh grouping (1,50,000.00), and the liability, package and
        ' payable totals follow at the end.
        Dim objResult As GeneralServiceResult = New GeneralService().GetQuatationDetails("918001")
        Assert.Equal("", objResult.ErrorMsg)
        Dim objQ As clsQuotationDTLS = objResult.ClsQuotationDTLS(0)
        Assert.Equal("5501|A. Kumar|Private Car Package|300000/-|310000/-|10000/-|/-|2900/-|9|1,50,000.00/-|151100/-|153100/-|153409/-",
            String.Join("|", objQ.POLICY_NO, objQ.PROPOSER_NAME, objQ.PRODUCT_NAME, objQ.VEHICLE_IDV, objQ.TOTAL_IDV, objQ.ELECTRICAL, objQ.NONELECTRICAL, objQ.NET_PREMIUM, objQ.EDUCATION_CESS,
                        objQ.PAID_DRIVER_ENDT_IMT_28_B2, objQ.TOTAL_LIABILITY_PREMIUM, objQ.TOTAL_PACKAGE_PREMIUM_AB, objQ.TOTAL_PREMIUM_PAYABLE))
    End Sub

    <Fact>
    Public Sub AnUnknownProposalHasNoDetails()
        Dim objService As New GeneralService()
        ' For an unknown reference, the quotation result still holds one entry, with an empty
        ' POLICY_NO. Index 0 can therefore be read without a check.
        Assert.Equal("No record found (Covernote Detail) for reference no: 918999!", objService.GetCovernoteDetails("918999").ErrorMsg)
        Dim objResult As GeneralServiceResult = objService.GetQuatationDetails("918999")
        Assert.Equal("No record found (Quatation Details) for reference no: 918999!", objResult.ErrorMsg)
        Assert.Equal("", objResult.ClsQuotationDTLS(0).POLICY_NO)
    End Sub
End Class
