Imports Xunit

' dbutil.GetOpenConnection, GetOpenRecordset and CheckNull in a request of the example host,
' over the ADODB stand-in.
<Collection("example host")>
Public Class AdoHelperTests
    <Fact>
    Public Sub ReadsTheRowsWithNullsReplaced()
        Dim page As String = ExampleHost.GetPage("ado.ashx")
        Assert.Contains("web_ado_1=WEBGRP" & vbLf, page)
        Assert.Contains("web_ado_2=(none)" & vbLf, page)
    End Sub
End Class
