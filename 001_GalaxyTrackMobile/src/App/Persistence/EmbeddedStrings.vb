' Mirrors EmbeddedData for text: it decrypts a separate manifest resource once into Data.
' ReadString decodes the same variable-length prefix and then turns the following bytes into a
' string.
Namespace App.Persistence
Friend NotInheritable Class EmbeddedStrings

#Region "Resource directives"
    Friend Shared ReadOnly Data As Byte()

    Shared Sub New()
        If (Data Is Nothing) Then
            Dim s As String = "R2FsYXh5VHJhY2sgTW9iaWxlJA=="
            Dim decodedBytes() As Byte = Convert.FromBase64String(s)
            s = System.Text.Encoding.UTF8.GetString(decodedBytes, 0, decodedBytes.Length)
            Dim stream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(s)
            Data = SecureStreamReader.DecryptStreamDefault(97, stream)
        End If

    End Sub
#End Region

    Friend Shared Function ReadString(ByVal offset As Integer) As String
        Dim length As Integer = 0
        ' The prefix here counts bytes, not characters. For example, a prefix byte 0x0A means 10
        ' bytes, which decode to 5 UTF-16 characters.
        If (Data(offset) And &H80) = 0 Then
            length = Data(offset)
            offset += 1
        ElseIf (Data(offset) And &H40) = 0 Then
            length = (Data(offset) And &H7F) << 8
            length = length Or Data(offset + 1)
            offset += 2
        Else
            length = (Data(offset) And &H3F) << 24
            length = length Or (CInt(Data(offset + 1)) << 16)
            length = length Or (CInt(Data(offset + 2)) << 8)
            length = length Or Data(offset + 3)
            offset += 4
        End If

        If (length < 1) Then
            ' An empty entry returns String.Empty without touching the decoder.
            Return String.Empty
        End If

        Dim s As String = System.Text.Encoding.Unicode.GetString(Data, offset, length)
        ' Encoding.Unicode is UTF-16 little-endian. Interning means repeated reads of the same
        ' offset return one shared instance.
        Return String.Intern(s)
    End Function

End Class
End Namespace
