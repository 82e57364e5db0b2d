Imports Xunit

' D4: DataObjectClass's OO4O in-proc access in a request of the example host, over the OO4O
' stand-in that Global puts into Application("OraSession").
<Collection("example host")>
Public Class InProcTests
    Private Const Page As String = "inproc.ashx?pkg=T_WEB_PKG&min=2&user="

    <Fact>
    Public Sub ReadsObjectsCursorsAndDynasetsAndCommitsTheTransaction()
        Assert.Equal("INS.REFERENCE_TYP" & vbLf & "2,two" & vbLf & "3,three" & vbLf & "web_ado_1,WEBGRP" & vbLf & "web_ado_2," & vbLf &
                     "added web_inproc_c,1" & vbLf, ExampleHost.GetPage(Page & "web_inproc_c&end=commit"))
        Assert.Equal("1", ExampleHost.Sql("SELECT count(*) FROM cnfgtr_grp_user WHERE userid = 'web_inproc_c'"))
    End Sub

    <Fact>
    Public Sub RollbackDropsWhatTheTransactionWrote()
        Assert.EndsWith("added web_inproc_r,1" & vbLf, ExampleHost.GetPage(Page & "web_inproc_r&end=rollback"))
        Assert.Equal("0", ExampleHost.Sql("SELECT count(*) FROM cnfgtr_grp_user WHERE userid = 'web_inproc_r'"))
    End Sub
End Class
