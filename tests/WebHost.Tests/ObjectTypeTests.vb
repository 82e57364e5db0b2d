Imports Xunit

' dbutil's Oracle object-type I/O (GetReferenceType, CreateOracleObject, SaveType, FetchType,
' FetchData) in a request of the example host, over the OO4O stand-in.
<Collection("example host")>
Public Class ObjectTypeTests
    <Fact>
    Public Sub GetsSavesAndFetchesAReference()
        Dim lines() As String = ExampleHost.GetPage("types.ashx?prod=11&module=PROPOSAL&status=NEW&save=T_WEB_PKG.SAVE_REF&fetch=T_WEB_PKG.FETCH_REF&index=WEB").Split(vbLf)
        Dim strNum As String = lines(0).Split("|"c)(0)
        Dim strToday As String = ExampleHost.Sql("SELECT to_char(current_date, 'YYYY-MM-DD')")
        Assert.Equal(strNum & "|" & strToday & "|NEW", lines(0))
        Assert.Equal("1|saved", lines(1))
        Assert.Equal("1|", lines(2))
        Assert.Equal(strNum & "|" & strToday & "|SAVED", lines(3))
        Assert.Equal("1|1|1|", lines(4))
    End Sub
End Class
