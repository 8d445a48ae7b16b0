' Builds the byte blob that KeyValueStore saves. Each WriteEntry appends one escaped, UTF-8
' encoded string and then the separator bytes to a MemoryStream, and ToBytes takes a snapshot of
' that stream. Empty strings and a one-character value equal to the marker are rewritten first, so
' that on reading SplitEntries can tell them apart from Nothing.
Imports System.Text
Imports System.IO

Namespace App.Persistence
    Friend NotInheritable Class KeyValueWriter
        Friend _buffer As MemoryStream
        Friend _cachedBytes As Byte()
        ''' <summary>
        ''' Reusable scratch space for encoding, so that a short entry does not allocate a new
        ''' array.
        ''' </summary>
        Friend _encodeBuffer(511) As Byte

        Friend Sub New()
            _buffer = New MemoryStream()
        End Sub

        Private Shared _separatorBytes() As Byte = Encoding.UTF8.GetBytes(TextEscaper.Separator)
        Private Shared _emptyMarkerBytes() As Byte = Encoding.UTF8.GetBytes(EmbeddedStrings.ReadString(18467))

        Friend Sub WriteEntry(ByVal value As String)
            ' Nothing is written as a separator with no text before it, which SplitEntries reads
            ' back as Nothing.
            If (value Is Nothing) Then
                _buffer.Write(_separatorBytes, 0, _separatorBytes.Length)
                Return
            ElseIf (value.Length = 0) Then
                _buffer.Write(_emptyMarkerBytes, 0, _emptyMarkerBytes.Length)
                _buffer.Write(_separatorBytes, 0, _separatorBytes.Length)
                Return
            ElseIf (value.Length = 1) AndAlso (value = EmbeddedStrings.ReadString(18467)) Then
                value = EmbeddedStrings.ReadString(18470)
            End If
            value = TextEscaper.Escape(value)
            Dim byteCount As Integer = Encoding.UTF8.GetByteCount(value)
            If (byteCount > _encodeBuffer.Length) Then
                ' The buffer at least doubles: a 700-byte entry with the 512-byte buffer gives
                ' max(700, 1024) = 1024 bytes.
                _encodeBuffer = New Byte((Math.Max(byteCount, (_encodeBuffer.Length * 2)) - 1)) {}
            End If
            Dim written As Integer = Encoding.UTF8.GetBytes(value, 0, value.Length, _encodeBuffer, 0)
            _buffer.Write(_encodeBuffer, 0, written)
            _buffer.Write(_separatorBytes, 0, _separatorBytes.Length)
        End Sub

        Friend Function ToBytes() As Byte()
            ' The first result is cached, so entries written after the first ToBytes call are not
            ' in the returned bytes.
            If (_cachedBytes IsNot Nothing) Then
                Return _cachedBytes
            ElseIf (0 = _buffer.Position) Then
                Return Nothing
            End If
            _cachedBytes = _buffer.ToArray()
            Return _cachedBytes
        End Function

        ''' <summary>
        ''' Replaces the cached result that ToBytes returns from now on.
        ''' </summary>
        Friend Sub SetBytes(ByVal data As Byte())
            _cachedBytes = data
        End Sub

    End Class
End Namespace
