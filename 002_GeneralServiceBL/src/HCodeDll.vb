Imports System.Security.Cryptography
Imports System.Text

Namespace Global.HCodeDll
    ''' <summary>The product's hash for tokens and transaction ids: SHA-256 of the text, in hex.</summary>
    Public Class HashClass
        Public Shared Function HCode(ByVal Text As String) As String
            Dim hash() As Byte = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(Text))
            Return BitConverter.ToString(hash).Replace("-", "")
        End Function
    End Class
End Namespace
