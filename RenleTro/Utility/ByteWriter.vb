Namespace Utility

    ''' <summary>Collects written values as bytes, each word most significant byte first.</summary>
    Public Class ByteWriter : Implements IDisposable
        Private mStream As New System.IO.MemoryStream()

        ''' <summary>
        ''' Writes each word big-endian: &amp;H3034 becomes bytes &amp;H30 then &amp;H34.
        ''' </summary>
        Public Sub Write(ByVal Words As IEnumerable(Of UShort))
            For Each Word As UShort In Words
                mStream.WriteByte(CByte(Word >> 8))
                mStream.WriteByte(CByte(Word And &HFF))
            Next
        End Sub

        Public Function Data() As Byte()
            ' ToArray copies the whole stream whatever its position.
            Return mStream.ToArray()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            mStream.Dispose()
        End Sub
    End Class

End Namespace
