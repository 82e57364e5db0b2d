Imports System.IO
Imports System.IO.Compression

''' <summary>
''' A text and its compressed form (GZip, then Base64), in the encoding given: setting one side
''' sets the other.
''' </summary>
Friend Class CompressedString
    ''' <summary>
    ''' Reads and writes of both properties go through this one encoding, so text is turned into
    ''' bytes and back with the same encoding.
    ''' </summary>
    Private objCVEncoding As System.Text.Encoding
    Private strCVUnCompressed As String

    Public Sub New(ByVal objEncoding As System.Text.Encoding)
        objCVEncoding = objEncoding
    End Sub

    Public Property UnCompressed As String
        Get
            Return strCVUnCompressed
        End Get
        Set(ByVal value As String)
            strCVUnCompressed = value
        End Set
    End Property

    Public Property Compressed As String
        Get
            ' UnCompressed must be set first, because Encoding.GetBytes throws on a Nothing
            ' string, so reading Compressed on a new instance fails.
            Dim bytes() As Byte = objCVEncoding.GetBytes(strCVUnCompressed)
            Using msOut As New MemoryStream()
                ' The GZip stream is closed before ToArray so that its final block and footer are
                ' in the buffer. Calling ToArray inside this Using would give a truncated stream.
                Using gz As New GZipStream(msOut, CompressionMode.Compress)
                    gz.Write(bytes, 0, bytes.Length)
                End Using
                Return Convert.ToBase64String(msOut.ToArray())
            End Using
        End Get
        Set(ByVal value As String)
            ' Reverses the getter: Base64 to bytes, decompress, then decode with this instance's
            ' encoding, which must match the one that did the compressing.
            Using gz As New GZipStream(New MemoryStream(Convert.FromBase64String(value)), CompressionMode.Decompress)
                Using reader As New StreamReader(gz, objCVEncoding)
                    strCVUnCompressed = reader.ReadToEnd()
                End Using
            End Using
        End Set
    End Property
End Class
