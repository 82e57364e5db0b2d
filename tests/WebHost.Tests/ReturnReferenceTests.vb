Imports Xunit

' ReturnReference in a request of the example host: the REF of an object table's row of a
' reference (its EXECUTE IMMEDIATE block run by the OO4O stand-in), read as the object it points to.
<Collection("example host")>
Public Class ReturnReferenceTests
    <Fact>
    Public Sub ReturnsTheRowOfTheReferenceAndNoDataForAnother()
        Dim query As String = "ref.ashx?type=REF_OBJ&table=T_WEB_PKG.REF_TAB&attrs=NOTE&date=" & ExampleHost.Sql("SELECT to_char(current_date, 'DD/MM/YYYY')") & "&num="
        Assert.Equal("web ref" & vbLf & "96601" & vbLf, ExampleHost.GetPage(query & "96601"))
        Assert.Equal("ReturnReference: ORA-01403: no data found" & vbLf, ExampleHost.GetPage(query & "96609"))
    End Sub
End Class
