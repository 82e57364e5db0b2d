Imports Xunit

' GetLOVDetailsForProduct over the CONFSYS node and LOV tables (product T140000 of testdb.sql).
Public Class LOVDetailsTests
    Implements IClassFixture(Of TestDatabase)

    <Fact>
    Public Sub TheProductsListOfValuesWithItsInputsAndOutputs()
        ' Product T140000 has exactly one list of values. Its scalar fields are joined with | so
        ' they can be compared in one assertion.
        Dim arrLOV As LOVDetails() = New GeneralService().GetLOVDetailsForProduct("T140000")
        Assert.Equal(1, arrLOV.Length)
        Dim objLOV As LOVDetails = arrLOV(0)
        Assert.Equal("L14MAKE|T140002|Make|True|PropVehicle_Make_Mandatary|MakeLOV_GetData",
            String.Join("|", objLOV.LOVIndex, objLOV.NodeIndex, objLOV.NodeName, objLOV.NodeMandatory, objLOV.ServicePropertyName, objLOV.ServiceMethodName))
        Assert.Equal({"T140003"}, objLOV.InputNodeIndexes)
        Assert.Equal({"pType"}, objLOV.InputParameterNames)
        Assert.Equal({"PropVehicle_VehicleType"}, objLOV.IPParamsServicePropNames)
        Assert.Equal({"pSearch"}, objLOV.SearchParameterNames)
        ' The captions are sorted first, so the check does not depend on the order they are
        ' returned in.
        Assert.Equal({"Code", "Make"}, objLOV.OutputCaptions.OrderBy(Function(c) c))
        Assert.Equal({"T140002"}, objLOV.OutputNodeIndexesAssociatedWithCtrls)
        Assert.Equal({"PropVehicle_Make_Mandatary"}, objLOV.OPParamsServicePropNames)
        Assert.Equal({1}, objLOV.OPParamsServicePropIndexes)

        ' An unknown product gives Nothing, not an empty array.
        Assert.Null(New GeneralService().GetLOVDetailsForProduct("T149999"))
    End Sub
End Class
