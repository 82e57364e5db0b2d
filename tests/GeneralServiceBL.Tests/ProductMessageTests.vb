Imports System.Data.OracleClient
Imports DbUtility
Imports Xunit

' GetFormattedProductMessage over gen_message_structure (row 9170 of testdb.sql) and
' IsMultiUIEnabled over confsys.cnfgtr_parameter_table.
Public Class ProductMessageTests
    Implements IClassFixture(Of TestDatabase)

    <Fact>
    Public Sub EncodedMessagesAreFormattedFromTheirRows()
        Dim objMsg As New clsConfExHandlingBL()
        Dim objService As New GeneralService()
        ' cfGetFixedMessage encodes message id 9170 with the values 100,200, and
        ' GetFormattedProductMessage fills them into the row's text and ends it with vbCrLf.
        Assert.Equal("Limit:9170Amount 100 over 200" & vbCrLf, objService.GetFormattedProductMessage(objMsg.cfGetFixedMessage("", "9170", "11", "3", "100,200")))
        ' No row for the id: the record's own ErrMsgID and Error text.
        Assert.Equal("3:Bad date" & vbCrLf, objService.GetFormattedProductMessage(objMsg.cfGetAlertMessage("Start", "Bad date", "11", "3")))
        ' Text that is not an encoded message comes back unchanged, with no vbCrLf added.
        Assert.Equal("Session expired", objService.GetFormattedProductMessage("Session expired"))
    End Sub

    <Fact>
    Public Sub MultiUIIsEnabledOnlyByTheEncryptedYes()
        Dim objCrypto As New passwordUtility.Class1()
        ' Only the encrypted YES enables multi UI. Encrypted NO, a plain YES and a missing row all
        ' give False, so the stored value is decrypted before the comparison.
        SetMultiUI(objCrypto.EncryptText("<DECRYPTION_KEY>", "<DECRYPTION_IV>", "YES"))
        Assert.True(New GeneralService().IsMultiUIEnabled())
        SetMultiUI(objCrypto.EncryptText("<DECRYPTION_KEY>", "<DECRYPTION_IV>", "NO"))
        Assert.False(New GeneralService().IsMultiUIEnabled())
        SetMultiUI("YES")
        Assert.False(New GeneralService().IsMultiUIEnabled())
        SetMultiUI(Nothing)
        Assert.False(New GeneralService().IsMultiUIEnabled())
    End Sub

    ''' <summary>
    ''' Deletes any MULTIUI_UNDERWRITING row and, when the value is not Nothing, inserts exactly
    ''' one, so each check reads one known row. Nothing leaves the parameter absent.
    ''' </summary>
    Private Shared Sub SetMultiUI(ByVal strValue As String)
        Dim objDB As New DataObjectClass()
        objDB.ExecuteSQL("DELETE FROM confsys.cnfgtr_parameter_table WHERE param_code = 'MULTIUI_UNDERWRITING'")
        If strValue IsNot Nothing Then
            Assert.Equal(1, objDB.ExecuteSQL("INSERT INTO confsys.cnfgtr_parameter_table (param_code, param_value) VALUES ('MULTIUI_UNDERWRITING', :pValue)",
                New IDataParameter() {New OracleParameter("pValue", strValue)}))
        End If
    End Sub
End Class
