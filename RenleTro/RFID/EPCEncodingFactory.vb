Imports System.Text.RegularExpressions

Namespace RFID.EPCglobal.TDS

    ''' <summary>Builds encodings from tag memory, hex text and URIs; Non-EPC tags go to the registered sub-factories.</summary>
    <CLSCompliant(False)>
    Public NotInheritable Class EPCEncodingFactory
        ''' <summary>
        ''' Matches four hex digits of PC, a dot, then one or more whole four-digit words. For
        ''' example, "3000.ABCD1234" gives PC &amp;H3000 and two words.
        ''' </summary>
        Private Const HexPattern As String = "^([0-9A-Fa-f]{4})\.((?:[0-9A-Fa-f]{4})+)$"
        ''' <summary>
        ''' Case-insensitive through the inline (?i). It takes a bit count from 1 to 999 with no
        ''' leading zero, an optional two-digit AFI, and hex of any length, which TryParseRawUri
        ''' pads or rejects.
        ''' </summary>
        Private Const RawUriPattern As String = "^(?i)urn:epc:raw:([1-9][0-9]{0,2})\.(?:x([0-9A-F]{2})\.)?x([0-9A-F]*)$"

        Private Sub New()
        End Sub

        ''' <summary>A new encoding of the tag's memory: the registered scheme that claims it, else plain EPCMemory.</summary>
        Public Shared Function Create(ByVal Tag As EPCEncoding) As EPCEncoding
            ' Nothing passes straight through as Nothing.
            If Tag Is Nothing Then Return Nothing
            Dim Data As UInt16() = Tag.GetEPCData()
            Dim NonEPC As NonEPCTag = Nothing
            ' Only a PC with the toggle bit set is offered to the registered schemes. Otherwise,
            ' or when no scheme claims it, the memory stays a plain EPCMemory.
            If GetNSIToggleBitFromPC(Tag.ProtocolControl) Then NonEPC = NonEPCTagFactory.Create(Tag.ProtocolControl, Data)
            If NonEPC IsNot Nothing Then Return NonEPC
            Return New EPCMemory(Tag.ProtocolControl, Data)
        End Function

        ''' <summary>Reads hex ("PPPP.EEEE…"), a raw URI or a registered scheme's tag URI.</summary>
        Public Shared Function TryParse(ByVal Str As String, ByRef Tag As EPCEncoding) As Boolean
            ' Tries the forms in order: hex first, then raw URI, then the registered schemes. Any
            ' exception a scheme throws while parsing becomes False here.
            If TryParseHex(Str, Tag) OrElse TryParseRawUri(Str, Tag) Then Return True
            Try
                Tag = NonEPCTagFactory.ParseTagEncodingUri(Str)
            Catch ex As Exception
                Tag = Nothing
            End Try
            Return Tag IsNot Nothing
        End Function

        Public Shared Function TryParseHex(ByVal Str As String, ByRef Tag As EPCEncoding) As Boolean
            Tag = Nothing
            ' Nothing is mapped to Match.Empty, which never succeeds.
            Dim m As Match = If(Str Is Nothing, Match.Empty, Regex.Match(Str, HexPattern))
            If Not m.Success Then Return False
            Dim PC As UInt16 = Convert.ToUInt16(m.Groups(1).Value, 16)
            Dim Hex As String = m.Groups(2).Value
            ' The word count comes from the hex length. FromWords rejects a PC that disagrees:
            ' "1000.ABCD" has PC &H1000, whose word count is 2, but only one word follows, so
            ' parsing fails.
            Tag = FromWords(PC, Hex, Hex.Length \ 4)
            Return Tag IsNot Nothing
        End Function

        Public Shared Function TryParseRawUri(ByVal Str As String, ByRef Tag As EPCEncoding) As Boolean
            Tag = Nothing
            Dim m As Match = If(Str Is Nothing, Match.Empty, Regex.Match(Str, RawUriPattern))
            If Not m.Success Then Return False
            ' Rounds the bit count up to whole words: 96 bits give 6 words, and 97 give 7.
            Dim NumWords As Integer = WordsForNumBits(CInt(m.Groups(1).Value))
            ' Short hex is padded with zeros at the end: "urn:epc:raw:96.x1234" becomes 24 digits.
            ' Longer hex is left as it is and rejected on the next line.
            Dim Hex As String = m.Groups(3).Value.PadRight(NumWords * 4, "0"c)
            ' The PC word count has only five bits, so anything over 31 words cannot be encoded. A
            ' bit count up to 999 could ask for as many as 63.
            If Hex.Length <> NumWords * 4 OrElse NumWords > 31 Then Return False
            Dim HasAFI As Boolean = m.Groups(2).Success
            ' The toggle bit is set only when an AFI is given. For example, 96 bits with AFI &HA1
            ' gives (6 << 11) Or &H100 Or &HA1 = &H31A1.
            Dim PC As UInt16 = EncodeProtocolControl(NumWords, HasAFI, If(HasAFI, Convert.ToByte(m.Groups(2).Value, 16), CByte(0)))
            Tag = FromWords(PC, Hex, NumWords)
            Return Tag IsNot Nothing
        End Function

        ' The PC's word count must match the words given.
        Private Shared Function FromWords(ByVal PC As UInt16, ByVal Hex As String, ByVal NumWords As Integer) As EPCEncoding
            If GetNumWordsFromPC(PC) <> NumWords Then Return Nothing
            Dim Data(NumWords - 1) As UInt16
            For i As Integer = 0 To NumWords - 1
                Data(i) = Convert.ToUInt16(Hex.Substring(4 * i, 4), 16)
            Next
            ' Create copies the words and may hand them to a registered Non-EPC scheme.
            Return Create(New EPCMemory(PC, Data))
        End Function
    End Class

    ''' <summary>The registry of Non-EPC tag schemes.</summary>
    <CLSCompliant(False)>
    Public NotInheritable Class NonEPCTagFactory
        ''' <summary>
        ''' Kept in registration order, which decides which scheme wins. Access goes only through
        ''' Register and Registered, both under this lock.
        ''' </summary>
        Private Shared ReadOnly mFactories As New List(Of NonEPCTagSubFactory)

        Private Sub New()
        End Sub

        Public Shared Sub Register(ByVal Factory As NonEPCTagSubFactory)
            SyncLock mFactories
                ' A scheme that is already present is not added twice, so it keeps its first
                ' place.
                If Not mFactories.Contains(Factory) Then mFactories.Add(Factory)
            End SyncLock
        End Sub

        Private Shared Function Registered() As NonEPCTagSubFactory()
            SyncLock mFactories
                ' Returns a snapshot, so callers loop without holding the lock, and a Register
                ' call during the loop cannot disturb it.
                Return mFactories.ToArray()
            End SyncLock
        End Function

        ''' <summary>The first scheme that takes the AFI and builds a valid tag; Nothing if none does.</summary>
        Public Shared Function Create(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As NonEPCTag
            For Each f As NonEPCTagSubFactory In Registered()
                If f.IsValidAFI(GetAFIFromPC(Gen2PC)) Then
                    Dim Tag As NonEPCTag = Nothing
                    Try
                        ' An ArgumentException, such as the word-count check in InitNonEPCTag,
                        ' means this scheme declines the tag and the next one is tried. Other
                        ' exceptions propagate to the caller.
                        Tag = f.Create(Gen2PC, EPCData)
                    Catch ex As ArgumentException
                    End Try
                    If Tag IsNot Nothing Then Return Tag
                End If
            Next
            Return Nothing
        End Function

        ''' <summary>The tag from the first scheme whose URI pattern matches; its parse errors propagate.</summary>
        Public Shared Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
            For Each f As NonEPCTagSubFactory In Registered()
                ' The first scheme whose pattern matches does the parsing, and no later scheme is
                ' tried even if it returns Nothing.
                If f.IsValidTagEncoding(Uri) Then Return f.ParseTagEncodingUri(Uri)
            Next
            Return Nothing
        End Function
    End Class

    ''' <summary>One Non-EPC tag scheme, registered with NonEPCTagFactory.Register.</summary>
    <CLSCompliant(False)>
    Public MustInherit Class NonEPCTagSubFactory
        ''' <summary>
        ''' NonEPCTagFactory filters by IsValidAFI before trying Create. Create declines a tag by
        ''' returning Nothing or throwing ArgumentException. IsValidTagEncoding picks the scheme
        ''' that parses a URI.
        ''' </summary>
        Public MustOverride Function IsValidAFI(ByVal AFI As Byte) As Boolean
        Public MustOverride Function IsValidTagEncoding(ByVal Uri As String) As Boolean
        Public MustOverride Function Create(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As NonEPCTag
        Public MustOverride Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As NonEPCTag
        Public MustOverride Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
    End Class

End Namespace
