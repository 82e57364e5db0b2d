Imports DbUtility
Imports Xunit

Public Class MessageFormattingTests
    <Fact>
    Public Sub BuildersEncodeTheSegments()
        Dim objMsg As New clsConfExHandlingBL()
        ' Each segment is "<*>", a key, "<~>" and a value, and "<#>" ends the message. Text before
        ' the segments is followed by a new line, and an empty one adds nothing.
        Assert.Equal("Start" & vbNewLine & "<*>ErrMsgID<~>3<*>PRODCODE<~>11<*>Error<~>Bad date<#>", objMsg.cfGetAlertMessage("Start", "Bad date", "11", "3"))
        Assert.Equal("<*>ErrMsgID<~>3<*>PRODCODE<~>11<*>MSGID<~>25<*>DefVal<~>100,200<#>", objMsg.cfGetFixedMessage("", "25", "11", "3", "100,200"))
        ' EXTYPE holds the full type name of the exception, and Error holds its ToString.
        Assert.Equal("<*>ErrMsgID<~>4<*>PRODCODE<~>11<*>EXTYPE<~>System.ArgumentException<*>Error<~>" & New ArgumentException("x").ToString() & "<#>", objMsg.cfGetExeptionMessage(New ArgumentException("x"), "", "11", "4"))
    End Sub

    <Fact>
    Public Sub CastErrorsNameTheirDataType()
        Dim objMsg As New clsConfExHandlingBL()
        Dim exCast As InvalidCastException = Nothing
        Try
            ' An unparseable string makes ToDate throw InvalidCastException, and the built message
            ' names Date in a DATATYPE segment.
            Dim d As Date = Microsoft.VisualBasic.CompilerServices.Conversions.ToDate("no date")
        Catch ex As InvalidCastException
            exCast = ex
        End Try
        Assert.Contains("<*>DATATYPE<~>Date<*>", objMsg.cfGetExeptionMessage(exCast, "", "11", "4"))
    End Sub

    <Fact>
    Public Sub CustomMessageFillsPlainTextAndHeaderWithoutDatabase()
        Dim objMsg As New clsConfExHandlingBL()
        ' Without a message id, the markers are filled from the default values and the heading
        ' text comes first. The header is the product code with a dash, and no table is read.
        Dim strEncoded As String = objMsg.cfGetAlertMessage("Check input", "Amount [@%] over [@%]", "11", "3", "", "100,200")
        objMsg.csSetParamValuesForMessage(strEncoded, "")
        Assert.Equal(" Check input" & vbNewLine & vbNewLine & "3, Amount 100 over 200", objMsg.UnFormattedErrorMessage)
        Assert.Equal("11-", objMsg.ErrorMessageHeader)
        Assert.Contains("{Color} 3 {EndColor}", objMsg.ErrorMessage)
    End Sub

    <Fact>
    Public Sub PlainTextStaysAsGiven()
        Dim objMsg As New clsConfExHandlingBL()
        ' Text without segments is passed through unchanged to both properties.
        objMsg.csSetParamValuesForMessage("Session expired", "")
        Assert.Equal("Session expired", objMsg.UnFormattedErrorMessage)
        Assert.Equal("Session expired", objMsg.ErrorMessage)
    End Sub
End Class
