' Base class for MelleLio non-EPC tags that adds URI-prefix and header/subheader handling on top
' of NonEPCTag. Every constructor ends in InitMelleLioTag, which passes bit count, Gen2 PC and EPC
' words to InitNonEPCTag. The constructors taking an AFI build the PC from the word count, and the
' Header/SubHeader one also prefills word 0. Subclasses supply _UriTagType for UriTagPrefix, and
' can call the five-argument InitMelleLioTag to reject EPC data whose word 0 carries the wrong
' header bytes.
Option Explicit On
Option Strict On

Imports RenleTro.RFID.EPCglobal.TDS

Namespace MelleLio

  <CLSCompliant(False)> _
  <RenleTro.Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
  Public MustInherit Class MelleLioTag
    Inherits NonEPCTag

    Public Const UrnMelleLioNamespaceId As String = "mellelio"
    ''' <summary>
    ''' This literal repeats UrnMelleLioNamespaceId, so changing one without the other makes the
    ''' prefix and patterns disagree with the namespace constant.
    ''' </summary>
    Public Const UriMelleLioTagTypePrefix As String = "urn:mellelio:tag:"
    ''' <summary>
    ''' A type is lowercase letters, a dash and digits, such as "abc-96"; "ABC-96" or "abc" does not
    ''' match.
    ''' </summary>
    Public Const UriMelleLioTagTypeRegexPattern As String = "[a-z]+-[0-9]+"
    Public Const UriMelleLioTagBodyRegexPattern As String = ".+"
    ''' <summary>
    ''' Matches a full URI such as "urn:mellelio:tag:abc-96:&lt;body&gt;": a lowercase type, a dash,
    ''' digits, then a non-empty body.
    ''' </summary>
    Public Const UriMelleLioTagEncodingRegexPattern As String = "^" & UriMelleLioTagTypePrefix & UriMelleLioTagTypeRegexPattern & ":" & UriMelleLioTagBodyRegexPattern & "$"
    ''' <summary>
    ''' Same as the full pattern but without the "urn:mellelio:tag:" prefix.
    ''' </summary>
    Public Const UriMelleLioTagEncodingRegexPatternTagShort As String = "^" & UriMelleLioTagTypeRegexPattern & ":" & UriMelleLioTagBodyRegexPattern & "$"

    Protected Sub New()
      ' Does nothing.
    End Sub

    ''' <summary>
    ''' WordsForNumBits is called for both the PC and the array, so the PC's word count matches the
    ''' array length.
    ''' </summary>
    Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte)
      Dim gen2pc As UShort = EncodeProtocolControl(WordsForNumBits(NumBits), False, AFI)
      Dim epcData() As UShort = EPCEncoding.CreateEPCDataArray(WordsForNumBits(NumBits))
      InitMelleLioTag(NumBits, gen2pc, epcData)
    End Sub

    Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal Header As Byte, ByVal SubHeader As Byte)
      Dim gen2pc As UShort = EncodeProtocolControl(WordsForNumBits(NumBits), False, AFI)
      Dim epcData() As UShort = CreateEPCDataArray(WordsForNumBits(NumBits), Header, SubHeader)
      InitMelleLioTag(NumBits, gen2pc, epcData)
    End Sub

    ''' <summary>
    ''' The PC's word count comes from NumBits, not from EPCData.Length, so an array of another
    ''' length is not adjusted here.
    ''' </summary>
    Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal EPCData() As UShort)
      Dim gen2pc As UShort = EncodeProtocolControl(WordsForNumBits(NumBits), False, AFI)
      InitMelleLioTag(NumBits, gen2pc, EPCData)
    End Sub

    Protected Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
      InitMelleLioTag(NumBits, Gen2PC, EPCData)
    End Sub

    Public ReadOnly Property Header() As Byte
      Get
        ' An empty array throws this message instead of an index error.
        If mEPCData.Length < 1 Then Throw New Exception("EPCData is not initialized.")
        ' Word 0 = &H1A2B gives &H1A; after an 8-bit shift the value fits a byte, so CByte cannot
        ' overflow.
        Return CByte(mEPCData(0) >> 8)
      End Get
    End Property

    Public ReadOnly Property SubHeader() As Byte
      Get
        If mEPCData.Length < 1 Then Throw New Exception("EPCData is not initialized.")
        ' Word 0 = &H1A2B gives &H2B.
        Return CByte(mEPCData(0) And &HFF)
      End Get
    End Property

    Public Overrides ReadOnly Property UriTagPrefix() As String
      Get
        Dim tagType As String = Me._UriTagType
        If (tagType Is Nothing) Then
          Return Nothing
        End If
        ' For example, type "abc-96" gives "urn:mellelio:tag:abc-96:".
        Return (UriMelleLioTagTypePrefix & tagType & ":")
      End Get
    End Property

    ''' <summary>
    ''' Returning Nothing makes UriTagPrefix return Nothing.
    ''' </summary>
    Protected MustOverride ReadOnly Property _UriTagType() As String

    Protected Sub InitMelleLioTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
      InitNonEPCTag(NumBits, Gen2PC, EPCData)
    End Sub

    ''' <summary>
    ''' The base init runs before the checks, so the object is already initialized when a mismatch
    ''' throws, and the checks read the EPCData argument.
    ''' </summary>
    Protected Sub InitMelleLioTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16, ByVal ExpectedHeaderByte As Byte, ByVal ExpectedSubHeaderByte As Byte)
      ' Header and SubHeader must be aligned on word boundaries.
      ' After Gen2PC, byte 0 is header, byte 1 is subheader.
      InitMelleLioTag(NumBits, Gen2PC, EPCData)

      Dim HeaderByte As Byte = CByte(EPCData(0) >> 8)
      If HeaderByte <> ExpectedHeaderByte Then
        Dim s As String = String.Format("Unexpected Header Byte 0x{0:X2}.  Should be 0x{1:X2}.", HeaderByte, ExpectedHeaderByte)
        Throw New ArgumentException(s, "EPCData")
      End If

      Dim SubHeaderByte As Byte = CByte(EPCData(0) And &HFF)
      If SubHeaderByte <> ExpectedSubHeaderByte Then
        Dim s As String = String.Format("Unexpected SubHeader Byte 0x{0:X2}. Should be 0x{1:X2}.", SubHeaderByte, ExpectedSubHeaderByte)
        Throw New ArgumentException(s, "EPCData")
      End If
    End Sub

    ''' <summary>
    ''' All words stay zero except word 0; NumWords of zero gives an empty array and the write to
    ''' index 0 throws.
    ''' </summary>
    Protected Shared Function CreateEPCDataArray(ByVal NumWords As Integer, ByVal Header As Byte, ByVal SubHeader As Byte) As UShort()
      Dim EPCData(NumWords - 1) As UShort
      ' Header &H1A and SubHeader &H2B give &H1A2B, which Header and SubHeader read back
      ' unchanged.
      EPCData(0) = ((CUShort(Header) << 8) Or SubHeader)
      Return EPCData
    End Function

  End Class

End Namespace
