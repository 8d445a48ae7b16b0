' Loads one byte blob from an embedded manifest resource, run through
' SecureStreamReader.DecryptStreamDefault, and serves typed reads at offsets that callers supply.
' Numeric reads take bytes straight from the given offset. Blocks carry a variable-length length
' prefix that CopyPrefixedBlock decodes before copying. There is no bounds checking beyond what
' array indexing and BitConverter enforce.
Namespace App.Persistence
Friend NotInheritable Class EmbeddedData

#Region "Resource directives"
    Friend Shared ReadOnly Data As Byte()
    Friend ReadOnly DataOffset As Integer

    ''' <summary>
    ''' A shared constructor runs once, before any shared member is first used, so Data is filled
    ''' before any Read call. The resource name is kept as Base64 and turned into text as UTF-8
    ''' before the lookup.
    ''' </summary>
    Shared Sub New()
        If (Data Is Nothing) Then
            Dim s As String = "R2FsYXh5VHJhY2sgTW9iaWxlJQ=="
            Dim decodedBytes() As Byte = Convert.FromBase64String(s)
            s = System.Text.Encoding.UTF8.GetString(decodedBytes, 0, decodedBytes.Length)
            Dim stream As System.IO.Stream = System.Reflection.Assembly.GetExecutingAssembly().GetManifestResourceStream(s)
            Data = SecureStreamReader.DecryptStreamDefault(97, stream)
        End If

    End Sub
#End Region

    ''' <summary>
    ''' BitConverter reads 4 bytes from offset in the machine's byte order. The sibling readers
    ''' below work the same way, reading 8, 4 and 8 bytes.
    ''' </summary>
    Friend Shared Function ReadInt(ByVal offset As Integer) As Integer
        Return BitConverter.ToInt32(Data, offset)
    End Function

    Friend Shared Function ReadLong(ByVal offset As Integer) As Long
        Return BitConverter.ToInt64(Data, offset)
    End Function

    Friend Shared Function ReadFloat(ByVal offset As Integer) As Single
        Return BitConverter.ToSingle(Data, offset)
    End Function

    Friend Shared Function ReadDouble(ByVal offset As Integer) As Double
        Return BitConverter.ToDouble(Data, offset)
    End Function

    Friend Shared Sub CopyPrefixedBlock(ByVal destination As Array, ByVal offset As Integer)
        Dim length As Integer = 0
        ' The prefix works as follows: high bit clear means a one-byte length of 0 to 127. Bits 10
        ' mean a two-byte, 14-bit length, and bits 11 mean a four-byte, 30-bit length. For
        ' example, bytes 0x81 0x02 give (0x01<<8) Or 0x02 = 258, and the data starts at offset+2.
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

        ' A zero length returns without touching destination.
        If (length < 1) Then
            Return
        End If

        ' Copies length bytes into destination starting at its first byte, so destination must be
        ' a primitive array with at least that many bytes.
        System.Buffer.BlockCopy(Data, offset, destination, 0, length)
    End Sub

End Class
End Namespace
