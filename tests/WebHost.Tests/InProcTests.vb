Imports Xunit

' DataObjectClass's OO4O in-proc access in a request of the example host, over the OO4O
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

    ' An unknown package (in-proc page) or a module CNFGTR_GET_REFERENCE_TYP refuses (types page)
    ' is answered with the library's message.
    <Fact>
    Public Sub AnUnknownPackageOrModuleGetsTheLibrarysMessage()
        Assert.Equal("getCursorDataTable: Message :3F000: schema ""t_nope"" does not exist" & vbLf, ExampleHost.GetPage("inproc.ashx?pkg=T_NOPE&min=2&user=x&end=rollback"))
        Assert.Equal("GetReferenceType: Product index and module are required" & vbLf, ExampleHost.GetPage("types.ashx?prod=11&module=&status=NEW"))
    End Sub
End Class
