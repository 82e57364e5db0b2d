Imports Xunit

Public Class GeneralServiceTests
    <Fact>
    Public Sub TransactionIdFollowsItsInput()
        Dim objService As New GeneralService()
        Dim strErr As String = Nothing
        ' The same time, user and context give the same id, while a time one second later gives a
        ' different one, so the id depends on its input. strErr stays Nothing throughout.
        Dim strId As String = objService.GetTransactionID("15/12/2025 10:30:00", "USER1", "PROPOSAL", strErr)
        Assert.False(String.IsNullOrEmpty(strId))
        Assert.Equal(strId, objService.GetTransactionID("15/12/2025 10:30:00", "USER1", "PROPOSAL", strErr))
        Assert.NotEqual(strId, objService.GetTransactionID("15/12/2025 10:30:01", "USER1", "PROPOSAL", strErr))
        Assert.Null(strErr)
    End Sub

    <Fact>
    Public Sub EncryptedTextComesBackOnlyWithItsKeys()
        Dim objCrypto As New passwordUtility.Class1()
        ' Decryption needs the same key and second value used for encryption. A different key
        ' makes DecryptText throw CryptographicException rather than return other text.
        Dim strCipher As String = objCrypto.EncryptText("K3y!Batc", "USER1XXX", "BATCH-TOKEN-42")
        Assert.NotEqual("BATCH-TOKEN-42", strCipher)
        Assert.Equal("BATCH-TOKEN-42", objCrypto.DecryptText("K3y!Batc", "USER1XXX", strCipher))
        Assert.Throws(Of System.Security.Cryptography.CryptographicException)(Function() objCrypto.DecryptText("Other123", "USER1XXX", strCipher))
    End Sub
End Class
