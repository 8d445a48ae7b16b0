Imports RenleTro
Imports LogLevel = RenleTro.Logger.LogLevel
Imports System.IO


Namespace App.Persistence
Friend Module PersistenceHelpers

    ''' <summary>
    ''' Accepts seven digits not starting with 0, or one capital letter and six digits that are not
    ''' all zero, e.g. "1234567" and "A000001" match, "0123456" and "A000000" do not.
    ''' </summary>
    Public Const CodePattern As String = "^([1-9][0-9]{6}|[A-Z](00000[1-9]|0000[1-9][0-9]|000[1-9][0-9]{2}|00[1-9][0-9]{3}|0[1-9][0-9]{4}|[1-9][0-9]{5}))$"

    Public Const SetMarker As Char = "X"c
    Public Const ClearMarker As Char = "-"c
    Public Const ColumnStep As Integer = 2


    Public Function BitsToString(ByVal bits() As Boolean) As String
        Dim result As String = ""
        For Each bit As Boolean In bits
            ' True is written as "1" and False as "0".
            result += If(bit, "1"c, "0"c)
        Next bit
        Return result
    End Function

    Public Function StringToBits(ByVal text As String) As Boolean()
        Dim bits As Boolean() = New Boolean(15) {}
        ' Positions past the text stay False, and characters past index 15 are ignored.
        For index As Integer = 0 To text.Length - 1
            If index >= bits.Length Then
                Exit For
            End If
            bits(index) = text(index) = "1"c
        Next index
        Return bits
    End Function

    ''' <summary>
    ''' Initialize Exclusion List on start
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Function LoadItems() As List(Of String)
        Dim items As New List(Of String)()
        Dim filePath As String = Path.Combine(PathHolder.AppPaths.PersistentAppDataDirectory, "ReadExclusionList.txt")
        Dim line As String = ""
        Try
            If File.Exists(filePath) Then
                Using reader As New StreamReader(filePath)
                    Do While Not reader.EndOfStream
                        line = reader.ReadLine()
                        If Not String.IsNullOrEmpty(line) Then
                            items.Add(line)
                        End If
                    Loop
                End Using
            Else
                AddDefaultExclusions(items)
                SaveExclusionList(items)
            End If
        Catch ex As Exception
            Logger.AppLogger.LogMsg(LogLevel.Error, "Crashed loading ReadExclusionList.txt file. [{0}]{1}", filePath, ex.Message)
            'just create default list; the file is left as it is, so no entry is lost
            AddDefaultExclusions(items)
        End Try
        Return items
    End Function

    ''' <summary>
    ''' Provides file writing to ReadExclusionList.txt file
    ''' </summary>
    Private Sub SaveExclusionList(ByVal items As List(Of String))
        Dim filePath As String = Path.Combine(PathHolder.AppPaths.PersistentAppDataDirectory, "ReadExclusionList.txt")

        Try
            If File.Exists(filePath) Then
                File.Delete(filePath)
            End If
            Using writer As New StreamWriter(filePath, False)
                For Each item As String In items
                    writer.WriteLine(item)
                Next item
            End Using
        Catch ex As Exception
            ' Write errors are only logged. The caller still gets the list in memory.
            Logger.AppLogger.LogMsg(LogLevel.Error, "Crashed writing exclusion list [{0}]. [{1}]", filePath, ex.Message)
        End Try
    End Sub

    Private Sub AddDefaultExclusions(ByRef items As List(Of String))
        'The following should not be used in any serial number
        'These items may not be read in by symbologies
        'Reference the rules for EPC validity
        items.Add("3000000000000000000000")
        items.Add("3000000000000000000001")
        items.Add("FFFFFFFFFFFFFFFFFFFFFF")
        items.Add("FFFFFFFFFFFFFFFFFFFFFE")
        items.Add("FFFFFFFFFFFFFFFFFFFFFD")
        items.Add("B2F0000063014244F09D05C5")
        items.Add("B2FFFF806301423C1DC6CCD7")
        items.Add("00000000000000000000000000000000") 'GS1 Defined invalid serial number
        items.Add("11111111111111111111111111111111") 'GS1 Defined invalid serial number
        items.Add("FFFFFFFFFFFFFFFFFFFFFFFFFFFFFFFF") 'GS1 Defined invalid serial number
        items.Add("000000000000")
        items.Add("111111111111")
        items.Add("FFFFFFFFFFFF")
    End Sub
End Module

End Namespace
