Option Explicit On
Option Strict On

Imports RenleTro.RFID.EPCglobal.TDS

<CLSCompliant(False)> _
Public Class BRIREZO96Factory
  Inherits NonEPCTagSubFactory

  Protected Shared mInstance As New BRIREZO96Factory       ' <- Thread-safe but not doubly-lockable.

  Protected Sub New()
    ' Does nothing.
  End Sub

  Public Shared ReadOnly Property Instance() As BRIREZO96Factory
    Get
      Return mInstance
    End Get
  End Property

  Public Shared Sub Register()
    ' Must run before the shared factory can build or parse BRIREZO96 tags.
    NonEPCTagFactory.Register(mInstance)
  End Sub

  Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
    Select Case AFI
      ' Only these three AFI values are accepted; any other AFI is rejected.
      Case &H10, &H11, &H12
        Return True
      Case Else
        Return False
    End Select
  End Function

  Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
    Return System.Text.RegularExpressions.Regex.IsMatch(Uri, BRIREZO96.UriRegexPattern)
  End Function

  Public Overrides Function Create(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
    ' This overload always assumes a 96-bit tag.
    Return Create(BRIREZO96.NumBits, Gen2PC, EPCData)
  End Function

  Public Overrides Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
    ' Returns Nothing rather than throwing when the protocol control word or the built tag fails
    ' validation.
    If Not BRIREZO96.IsValidGen2PC(Gen2PC) Then Return Nothing
    Dim tag As New BRIREZO96(Gen2PC, EPCData)
    If Not tag.IsValid() Then tag = Nothing
    Return tag
  End Function

  Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
    Return BRIREZO96.ParseTagEncodingURI(Uri)
  End Function

End Class

Namespace MelleLio

  <CLSCompliant(False)> _
  <RenleTro.Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
  Public MustInherit Class MelleLioTag
    Inherits NonEPCTag

    Public Const UrnMelleLioNamespaceId As String = "mellelio"
    Public Const UriMelleLioTagTypePrefix As String = "urn:mellelio:tag:"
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

    Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal EPCData() As UShort)
      Dim gen2pc As UShort = EncodeProtocolControl(WordsForNumBits(NumBits), False, AFI)
      InitMelleLioTag(NumBits, gen2pc, EPCData)
    End Sub

    Protected Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
      InitMelleLioTag(NumBits, Gen2PC, EPCData)
    End Sub

    Public ReadOnly Property Header() As Byte
      Get
        If mEPCData.Length < 1 Then Throw New Exception("EPCData is not initialized.")
        ' The header is the high byte of word 0. For example, &H1234 gives &H12.
        Return CByte(mEPCData(0) >> 8)
      End Get
    End Property

    Public ReadOnly Property SubHeader() As Byte
      Get
        If mEPCData.Length < 1 Then Throw New Exception("EPCData is not initialized.")
        ' The subheader is the low byte of word 0. For example, &H1234 gives &H34.
        Return CByte(mEPCData(0) And &HFF)
      End Get
    End Property

    Public Overrides ReadOnly Property UriTagPrefix() As String
      Get
        Dim tagType As String = Me._UriTagType
        If (tagType Is Nothing) Then
          ' Nothing when the subclass supplies no tag type.
          Return Nothing
        End If
        ' For example, type "abc-96" gives "urn:mellelio:tag:abc-96:".
        Return (UriMelleLioTagTypePrefix & tagType & ":")
      End Get
    End Property

    Protected MustOverride ReadOnly Property _UriTagType() As String

    Protected Sub InitMelleLioTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
      InitNonEPCTag(NumBits, Gen2PC, EPCData)
    End Sub

    Protected Sub InitMelleLioTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16, ByVal ExpectedHeaderByte As Byte, ByVal ExpectedSubHeaderByte As Byte)
      ' Header and SubHeader must be aligned on word boundaries.
      ' After Gen2PC, byte 0 is header, byte 1 is subheader.
      InitMelleLioTag(NumBits, Gen2PC, EPCData)

      ' The check runs after base initialisation, so a mismatch throws ArgumentException instead
      ' of returning a tag with the wrong header.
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

    Protected Shared Function CreateEPCDataArray(ByVal NumWords As Integer, ByVal Header As Byte, ByVal SubHeader As Byte) As UShort()
      ' The upper bound NumWords - 1 gives NumWords elements, so NumWords must be at least 1.
      ' Every word after the first stays zero.
      Dim EPCData(NumWords - 1) As UShort
      ' Packs the header into the high byte and the subheader into the low byte. For example, &HAB
      ' and &H01 give &HAB01.
      EPCData(0) = ((CUShort(Header) << 8) Or SubHeader)
      Return EPCData
    End Function

  End Class

End Namespace
