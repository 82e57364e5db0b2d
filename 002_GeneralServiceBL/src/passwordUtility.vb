Imports System.IO
Imports System.Security.Cryptography
Imports System.Text

Namespace Global.passwordUtility
    ''' <summary>
    ''' The product's crypto helper: DES with the first key as key and the second as initialisation
    ''' vector, each taken as its first 8 characters (a shorter one padded with zeros), cipher text
    ''' in Base64; MD5 hashes in hex.
    ''' </summary>
    Public Class Class1
        Public Function GenerateMD5Hash(ByVal Text As String) As String
            Dim hash() As Byte = MD5.Create().ComputeHash(Encoding.UTF8.GetBytes(Text))
            Return BitConverter.ToString(hash).Replace("-", "")
        End Function

        Public Function EncryptText(ByVal Key1 As String, ByVal Key2 As String, ByVal Text As String) As String
            Dim plain() As Byte = Encoding.UTF8.GetBytes(Text)
            Using des As New DESCryptoServiceProvider()
                Using enc As ICryptoTransform = des.CreateEncryptor(KeyBytes(Key1), KeyBytes(Key2))
                    Return Convert.ToBase64String(enc.TransformFinalBlock(plain, 0, plain.Length))
                End Using
            End Using
        End Function

        Public Function DecryptText(ByVal Key1 As String, ByVal Key2 As String, ByVal Text As String) As String
            Dim cipher() As Byte = Convert.FromBase64String(Text)
            Using des As New DESCryptoServiceProvider()
                Using dec As ICryptoTransform = des.CreateDecryptor(KeyBytes(Key1), KeyBytes(Key2))
                    Return Encoding.UTF8.GetString(dec.TransformFinalBlock(cipher, 0, cipher.Length))
                End Using
            End Using
        End Function

        Private Shared Function KeyBytes(ByVal Key As String) As Byte()
            Dim bytes(7) As Byte
            Dim given() As Byte = Encoding.ASCII.GetBytes(Key)
            Array.Copy(given, bytes, Math.Min(8, given.Length))
            Return bytes
        End Function

        ''' <summary>Reads the encrypted password kept in FilePath and decrypts it with the two keys.</summary>
        Public Function Decrypted_password(ByVal Key1 As String, ByVal Key2 As String, ByVal FilePath As String) As String
            Return DecryptText(Key1, Key2, File.ReadAllText(FilePath).Trim())
        End Function
    End Class
End Namespace
