Imports DbUtility
Imports Xunit

' Messages from the database: clsConfExHandlingBL reading gen_message_structure and writing its
' logs, on the PostgreSQL stand-in.
Public Class MessageDatabaseTests
    Implements IClassFixture(Of TestDatabase)

    ''' <summary>
    ''' The constructor runs before each test. It replaces message 9101 so there is one row, whose
    ''' two [@%] markers take the default values in order.
    ''' </summary>
    Public Sub New(ByVal db As TestDatabase)
        Dim objDb As New DataObjectClass()
        objDb.ExecuteSQL("delete from gen_message_structure where num_message_id = 9101")
        objDb.ExecuteSQL("insert into gen_message_structure (txt_message_heading, txt_message, txt_alert, txt_severity_level, num_message_id, num_product_code) values ('M9101', 'Amount [@%] over [@%]', 'Y', 'High', 9101, 11)")
    End Sub

    <Fact>
    Public Sub ProductMessageComesFromTheTableAndAnExceptionKeepsItsOwnText()
        Dim objMsg As New clsConfExHandlingBL()
        ' The heading and text come from the table for message 9101 and product 11. 100 and 200
        ' fill the markers, and the heading is followed by ":" and the error message id 3.
        objMsg.csSetParamValuesForMessage(objMsg.cfGetFixedMessage("", "9101", "11", "3", "100,200"), "")
        Assert.Contains("{Color} M9101:3 {EndColor}  {NewLine} Amount 100 over 200", objMsg.ErrorMessage)
        Assert.Equal(vbNewLine & "M9101:3, Amount 100 over 200", objMsg.UnFormattedErrorMessage)
        Assert.Equal("High", objMsg.csDisplayMessage("9101", "", "", "", "", "")(0)("TXT_SEVERITY_LEVEL"))
        ' With two comma-separated ids, csDisplayMessage returns Nothing.
        Assert.Null(objMsg.csDisplayMessage("9101,9102", "", "", "", "", ""))

        Dim objEx As New clsConfExHandlingBL()
        Dim ex As New ArgumentException("bad input")
        ' An exception message is not looked up in the table. Its text is the exception's
        ' ToString, which is also kept as TechErrorMessage.
        objEx.csSetParamValuesForMessage(objEx.cfGetExeptionMessage(ex, "", "11", "4"), "")
        Assert.Equal(vbNewLine & "4, " & ex.ToString(), objEx.UnFormattedErrorMessage)
        Assert.Equal(ex.ToString(), objEx.TechErrorMessage)
    End Sub

    <Fact>
    Public Sub ShownErrorsAreLoggedToTheMessageLog()
        Dim objMsg As New clsConfExHandlingBL()
        Dim objDb As New DataObjectClass()
        ' The apostrophe is stored unchanged, and the reference date string is stored as the date
        ' 26 November 2026.
        objMsg.csLogError("It's wrong", "9102", "26/11/2026", "USER9", "E7", "stack")
        Dim row As DataRow = objDb.getSQLDataRow("select txt_error_msg, dat_ref_date from ins.cnfgtr_message_log where num_ref_no = 9102 and txt_user_id = 'USER9'")
        Assert.Equal("It's wrong", row("TXT_ERROR_MSG"))
        Assert.Equal(New Date(2026, 11, 26), row("DAT_REF_DATE"))

        ' The log rows are removed so the next run reads only its own row.
        objDb.ExecuteSQL("delete from ins.cnfgtr_message_log where num_ref_no = 9102")
    End Sub
End Class
