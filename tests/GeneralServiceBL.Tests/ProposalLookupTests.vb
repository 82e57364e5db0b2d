Imports Xunit

' The proposal lookups of GeneralService on the proposals testdb.sql inserts.
Public Class ProposalLookupTests
    Implements IClassFixture(Of TestDatabase)

    <Fact>
    Public Sub ProposalStatusComesBothWays()
        Dim objService As New GeneralService()
        ' GetProposalStatus gives a result with the code and its description, or "No Record
        ' found." in ErrorText. GetProposalStatusForProposalNumber gives the code alone, trims the
        ' spaces around the number, and returns an empty string when nothing is found.
        Dim objResult As GeneralServiceResult = objService.GetProposalStatus("917001")
        Assert.Equal("UWA", objResult.ProposalStatus)
        Assert.Equal("Underwriter approved", objResult.ProposalStatusDescription)
        Assert.Equal("No Record found.", objService.GetProposalStatus("917999").ErrorText)
        Assert.Equal("UWA", objService.GetProposalStatusForProposalNumber(" 917001 "))
        Assert.Equal("", objService.GetProposalStatusForProposalNumber("917999"))
    End Sub

    <Fact>
    Public Sub PremiumAndPolicyNumberOfAProposal()
        Dim objService As New GeneralService()
        ' GetPremium wraps the proposal's Premium in a result and reports an unknown proposal
        ' through ErrorText. GetProposalPolicyNo instead returns an empty string.
        Dim objPremium As Premium = objService.GetPremium("917001").Premium
        Assert.Equal(500000.0, objPremium.TotalSI)
        Assert.Equal(1180.0, objPremium.TotalPremium)
        Assert.Equal(180.0, objPremium.ServiceTax)
        Assert.Equal(0.0, objPremium.StampDuty)
        Assert.Equal("No Record found.", objService.GetPremium("917999").ErrorText)
        Assert.Equal("POL/1", objService.GetProposalPolicyNo("917001"))
        Assert.Equal("", objService.GetProposalPolicyNo("917999"))
    End Sub

    <Fact>
    Public Sub PolicyLOVListsAtMostThirtyCompletedProposals()
        Dim objService As New GeneralService()
        ' The product index matches whatever its case (wfp02, WFP02). With no filters the list
        ' stops at 30 proposals, all numbered 9172.... Filtering by proposal and policy number
        ' leaves exactly one, and a blank index gives "Invalid ProductIndex.".
        Dim arrLOV() As clsProposalData = objService.GetWorkFlowPolicyLOV("wfp02", "", "", "").ProposalLOV
        Assert.Equal(30, arrLOV.Length)
        Assert.All(arrLOV, Sub(p) Assert.StartsWith("9172", p.ProposalNo))
        Dim objOne As clsProposalData = objService.GetWorkFlowPolicyLOV("WFP02", "9172007", "", "POL/L7").ProposalLOV.Single()
        Assert.Equal("Customer 7", objOne.CustomerName)
        Assert.Equal("Invalid ProductIndex.", objService.GetWorkFlowPolicyLOV(" ", "", "", "").ErrorText)
    End Sub
End Class
