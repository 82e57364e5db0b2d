Imports Xunit

' G12: the proposal lookups of GeneralService on the proposals testdb.sql inserts.
Public Class ProposalLookupTests
    Implements IClassFixture(Of TestDatabase)

    <Fact>
    Public Sub ProposalStatusComesBothWays()
        Dim objService As New GeneralService()
        Dim objResult As GeneralServiceResult = objService.GetProposalStatus("WFPROP1")
        Assert.Equal("UWA", objResult.ProposalStatus)
        Assert.Equal("Underwriter approved", objResult.ProposalStatusDescription)
        Assert.Equal("No Record found.", objService.GetProposalStatus("WFNONE").ErrorText)
        Assert.Equal("UWA", objService.GetProposalStatusForProposalNumber(" WFPROP1 "))
        Assert.Equal("", objService.GetProposalStatusForProposalNumber("WFNONE"))
    End Sub

    <Fact>
    Public Sub PremiumAndPolicyNumberOfAProposal()
        Dim objService As New GeneralService()
        Dim objPremium As Premium = objService.GetPremium("WFPROP1").Premium
        Assert.Equal(500000.0, objPremium.TotalSI)
        Assert.Equal(1180.0, objPremium.TotalPremium)
        Assert.Equal(180.0, objPremium.ServiceTax)
        Assert.Equal(0.0, objPremium.StampDuty)
        Assert.Equal("No Record found.", objService.GetPremium("WFNONE").ErrorText)
        Assert.Equal("POL/1", objService.GetProposalPolicyNo("WFPROP1"))
        Assert.Equal("", objService.GetProposalPolicyNo("WFNONE"))
    End Sub

    <Fact>
    Public Sub PolicyLOVListsAtMostThirtyCompletedProposals()
        Dim objService As New GeneralService()
        Dim arrLOV() As clsProposalData = objService.GetWorkFlowPolicyLOV("wfp02", "", "", "").ProposalLOV
        Assert.Equal(30, arrLOV.Length)
        Assert.All(arrLOV, Sub(p) Assert.StartsWith("WFL", p.ProposalNo))
        Dim objOne As clsProposalData = objService.GetWorkFlowPolicyLOV("WFP02", "WFL07", "", "POL/L7").ProposalLOV.Single()
        Assert.Equal("Customer 7", objOne.CustomerName)
        Assert.Equal("Invalid ProductIndex.", objService.GetWorkFlowPolicyLOV(" ", "", "", "").ErrorText)
    End Sub
End Class
