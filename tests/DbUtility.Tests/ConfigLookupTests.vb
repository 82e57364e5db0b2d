Imports DbUtility
Imports Xunit

' Configuration lookups and exclusions through dbutil on the PostgreSQL stand-in.
Public Class ConfigLookupTests
    Implements IClassFixture(Of TestDatabase)

    ' An item of the clause/condition/exclusion list, as ExclusionProcess reads and fills it.
    Public Class ExclusionItem
        ''' <summary>
        ''' The fields are public and lowercase because the result items are read back late bound,
        ''' as result(0).element and result(0).exclude.
        ''' </summary>
        Public node As String, element As String, exclude As String
    End Class

    ''' <summary>
    ''' xUnit builds a new instance for each test, so the T15 rows are deleted and inserted again
    ''' before every test. Each test therefore starts from the same data, whatever an earlier run
    ''' left.
    ''' </summary>
    Public Sub New(ByVal db As TestDatabase)
        Dim objDb As New DataObjectClass()
        objDb.ExecuteSQL("delete from cnfgtr_product_general_params where txt_product_code = 'T15'")
        ' The last column is 1 for MaxAge and 0 for MINAGE. The lookup below returns the value of
        ' the first and an empty string for the second.
        objDb.ExecuteSQL("insert into cnfgtr_product_general_params values ('T15', 'MaxAge', '65', 1), ('T15', 'MINAGE', '18', 0)")
        objDb.ExecuteSQL("delete from confsys.cnfgtr_node_mstr where nodeindx like 'T15%'")
        objDb.ExecuteSQL("delete from confsys.cnfgtr_node_map where nodeindx like 'T15%'")
        objDb.ExecuteSQL("insert into confsys.cnfgtr_node_mstr values ('T15P', 'Motor', 'Motor'), ('T15S', 'Risk', 'Risk'), ('T15F', 'Age', 'Age'), ('T15X', 'Age', 'Age')")
        ' The map builds the chain T15P, then T15S, then T15F. T15X is a separate root with the
        ' same name Age, so a name lookup under T15P has to return only T15F.
        objDb.ExecuteSQL("insert into confsys.cnfgtr_node_map values ('T15P', null), ('T15S', 'T15P'), ('T15F', 'T15S'), ('T15X', null)")
    End Sub

    <Fact>
    Public Sub ProductParamsAndNodesAreLookedUp()
        Dim util As New dbutil()
        Dim msg As String = ""
        ' The parameter name "maxage" finds the row stored as MaxAge, so the name match ignores
        ' case.
        Assert.Equal("65", util.cfGetProductGeneralParams("T15", "maxage", msg))
        Assert.Equal("", util.cfGetProductGeneralParams("T15", "MinAge", msg))
        ' Of the two nodes named Age, only the one under T15P comes back.
        Dim nodes As DataTable = util.cfGetNodeIndexFromNodeName("T15P", "Age")
        Assert.Equal(1, nodes.Rows.Count)
        Assert.Equal("T15F", nodes.Rows(0)("NODEINDX"))

        Dim path As String = ""
        ' GetFullPath returns 0 and builds the path from the root down, joining the captions with
        ' "/".
        Assert.Equal(0, util.GetFullPath("T15F", path, msg, New DataObjectClass()))
        Assert.Equal("Motor/Risk/Age", path)
    End Sub

    <Fact>
    Public Sub ExclusionProcessHandsBackEachElementWithItsFlag()
        Dim msg As String = ""
        Dim items As New ArrayList From {New ExclusionItem With {.node = "5", .element = "12"}}
        ' The one input item comes back with its element kept and exclude set to "0".
        Dim result As ArrayList = New dbutil().ExclusionProcess(New ExclusionItem(), 15, items, msg, Nothing)
        Assert.Equal(1, result.Count)
        Assert.Equal("12", result(0).element)
        Assert.Equal("0", result(0).exclude)
    End Sub
End Class
