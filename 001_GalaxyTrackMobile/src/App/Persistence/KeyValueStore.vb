' Keeps string settings in an in-memory Hashtable and moves them to and from the CryptoLicenseBase
' store as one byte blob. Saving walks the table through KeyValueWriter, writing each key and then
' its value. Loading decodes the blob as UTF-8 and rebuilds the table from the alternating pieces
' that SplitEntries returns. Initialize loads at most once per instance through EnsureLoaded,
' while Flush, Persist and PersistNow each call Save, which rewrites the whole table every time.
Imports System.Text
Namespace App.Persistence
    Friend NotInheritable Class KeyValueStore

        Friend _store As CryptoLicenseBase
        Private _loaded As Boolean
        ''' <summary>
        ''' Hashtable enumeration order is unspecified, so the order of pairs in a saved blob can
        ''' change between saves; loading does not depend on it.
        ''' </summary>
        Friend _entries As New Hashtable()

        Public Sub New(ByVal store As CryptoLicenseBase)
            Me._store = store
        End Sub

        ''' <summary>
        ''' The flag is set only after Load returns, so if the store throws, the next call tries to
        ''' load again.
        ''' </summary>
        Private Sub EnsureLoaded()
            If (Not _loaded) Then
                Load()
                _loaded = True
            End If
        End Sub

        Public Sub Flush()
            Dim saved As Boolean = Save()
        End Sub

        Friend Function Save() As Boolean
            Dim bytes As Byte() = ToBytes()
            ' An empty table makes the writer return Nothing, and an empty array is saved instead,
            ' so the store's earlier settings are still overwritten.
            If (bytes Is Nothing) Then
                bytes = New Byte() {}
            End If
            If (bytes IsNot Nothing) Then
                _store.SaveSettingsData(bytes)
            End If
            Return True
        End Function

        Friend Sub Load()
            _loaded = False
            Dim data As Byte() = _store.LoadSettingsData()
            ' Null or zero-length data skips FromBytes, which is the step that clears, so the
            ' entries already in memory stay as they are.
            If (data IsNot Nothing) Then
                If (data.Length > 0) Then
                    FromBytes(data)
                End If
            End If
        End Sub

        Friend Sub Persist()
            Dim saved As Boolean = Save()
        End Sub

        Friend Sub Initialize()
            EnsureLoaded()
        End Sub

        Friend Sub PersistNow()
            Dim saved As Boolean = Save()
        End Sub

        Private Function ToBytes() As Byte()
            Dim writer As New KeyValueWriter()
            For Each key As String In _entries.Keys
                writer.WriteEntry(key.ToString())
                Dim value = _entries(key)
                ' A Nothing value is written as a bare separator and reads back as Nothing.
                writer.WriteEntry(If(value IsNot Nothing, value.ToString(), Nothing))
            Next
            Return writer.ToBytes()
        End Function

        Private Sub FromBytes(ByVal data() As Byte)
            _entries.Clear()
            If (data IsNot Nothing) Then
                Dim text As String = Encoding.UTF8.GetString(data, 0, data.Length)
                Dim parts As ArrayList = SplitEntries(text)
                Dim index As Integer = 0
                ' Pieces alternate key, value; an odd count makes parts(index + 1) throw on the
                ' last key, and a repeated key keeps its last value.
                While (index < parts.Count)
                    _entries(parts(index)) = parts((index + 1))
                    index += 2
                End While
            End If
        End Sub

        ''' <summary>
        ''' Splits on unescaped character code 1; for "a", code 1, code 1, "b" it returns "a",
        ''' Nothing, "b", because the second separator sits at the piece start.
        ''' </summary>
        Friend Shared Function SplitEntries(ByVal text As String) As ArrayList
            Dim result As New ArrayList()
            If ((text Is Nothing) OrElse (text.Length = 0)) Then
                Return result
            End If
            Dim position As Integer = 0
            Dim start As Integer = position
            While (position < text.Length)
                Dim separatorIndex As Integer = text.IndexOf(ChrW(1), position)
                If (separatorIndex = -1) Then
                    ' A tail is only added when the text does not end with a separator; it is
                    ' unescaped but not mapped for the marker strings.
                    Dim rest As String = text.Substring(position, (text.Length - position))
                    rest = TextEscaper.Unescape(rest)
                    result.Add(rest)
                    Exit While
                ElseIf (separatorIndex > 0) AndAlso (text((separatorIndex - 1)) = ChrW(2)) Then
                    position = (separatorIndex + 1)
                Else
                    If (separatorIndex = start) Then
                        result.Add(Nothing)
                    Else
                        Dim entry As String = text.Substring(start, (separatorIndex - start))
                        entry = TextEscaper.Unescape(entry)
                        ' Reverses KeyValueWriter: the marker read back becomes an empty string,
                        ' and the substitute string becomes the marker again.
                        If (entry = EmbeddedStrings.ReadString(18467)) Then
                            entry = String.Empty
                        ElseIf (entry = EmbeddedStrings.ReadString(18470)) Then
                            entry = EmbeddedStrings.ReadString(18467)
                        End If
                        result.Add(entry)
                    End If
                    position = (separatorIndex + 1)
                    start = position
                End If
            End While
            Return result
        End Function

    End Class
End Namespace
