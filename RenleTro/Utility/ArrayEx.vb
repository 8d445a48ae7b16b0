Imports System.Runtime.CompilerServices

Namespace Utility

    Public Module ArrayEx

        ''' <summary>Each element formatted with format, joined with separator.</summary>
        <Extension()> _
        Public Function AsString(Of T As IFormattable)(ByVal values() As T, ByVal format As String, Optional ByVal separator As String = " ") As String
            ' A Nothing format provider means the current culture. For example, words &H1F and
            ' &H3034 with "X4" and "" give "001F3034".
            Return String.Join(separator, Array.ConvertAll(values, Function(v) v.ToString(format, Nothing)))
        End Function

        <Extension()> _
        Public Function GetSubset(Of T)(ByVal values() As T, ByVal start As Integer, ByVal count As Integer) As T()
            ' A count of 0 gives an empty array. A range running past the end of values makes
            ' Array.Copy throw.
            Dim result(count - 1) As T
            Array.Copy(values, start, result, 0, count)
            Return result
        End Function

    End Module

End Namespace
