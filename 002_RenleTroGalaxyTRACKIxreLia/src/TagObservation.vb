' Holds one tag observation reported by a station: the time, the tag, the station, reader and
' antenna, the kind of event, and an error code. The tag is kept both as a raw EPC string and as a
' parsed EPCEncoding. The EPCData and TagId setters and the constructors keep these two forms in
' step.
Option Explicit On
Option Strict On

Imports System.Xml.Serialization

Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal.TDS.Extensions

Imports RenleTro.GalaxyTRACK.IxreLia.Extensions

<Serializable()> _
<RenleTro.Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
<CLSCompliant(False)> _
Public Class TagObservation

  ''' <summary>
  ''' Maps each kind to its letter I, F, V or K, and maps Unknown or any other value to '?'.
  ''' SetObsType does the reverse.
  ''' </summary>
  Public Shared Function ObservationTypeToChar(ByVal ObsType As ObservationType) As Char
    Select Case ObsType
      Case ObservationType.Initialize
        Return "I"c
      Case ObservationType.FailedTag
        Return "F"c
      Case ObservationType.Visibility
        Return "V"c
      Case ObservationType.Kill
        Return "K"c
      Case Else
        Return "?"c
    End Select
  End Function

  ''' <summary>
  ''' XmlSerializer leaves this out, so it does not travel with a serialized observation.
  ''' </summary>
  <XmlIgnore()> _
  Public RecordId As Long

  ''' <summary>
  ''' Copies the backing fields directly, so no parsing is redone. The copy refers to the same
  ''' EPCEncoding object as the original.
  ''' </summary>
  Public Function Clone() As TagObservation
    Dim v = New TagObservation

    v.Timestamp = Timestamp
    v.mEPCData = mEPCData
    v.mTagId = mTagId
    v.StationName = StationName
    v.ReaderId = ReaderId
    v.Antenna = Antenna
    v.ObsType = ObsType
    v.ErrorCode = ErrorCode
    v.Code1 = Code1
    v.DeviceSerialNumber = DeviceSerialNumber

    Return v
  End Function

#Region " ObservationType Enum "

  <Serializable()> _
  <XmlType(TypeName:="TagObservation.ObservationType", [Namespace]:="http://schemas.datacontract.org/2004/07/RenleTro.GalaxyTrack.IxreLia")> _
  Public Enum ObservationType As Integer
    Unknown = 0
    Initialize = 1
    FailedTag = 2
    Visibility = 3
    Kill = 4
  End Enum

#End Region ' ObservationType Enum

  <XmlElement(Order:=0)> _
  Public Timestamp As Date

#Region " TagId To/From EPCData "

  Protected mEPCData As String
  <XmlElement(IsNullable:=True, Order:=1)> _
  Public Property EPCData() As String
    Get
      Return mEPCData
    End Get
    Set(ByVal Value As String)
      ' Nothing clears both forms. Otherwise, assigning Nothing to TagId first empties both, and
      ' then the string is parsed into TagId. On success, the TagId setter stores the tag and
      ' rewrites mEPCData as the tag's full hex string. On failure, the raw string is kept with no
      ' tag.
      If Value Is Nothing Then
        mEPCData = Nothing
        mTagId = Nothing
      Else
        TagId = Nothing
        If Not Value.TryParse(TagId) Then mEPCData = Value
      End If
    End Set
  End Property

  Protected mTagId As EPCEncoding

  <XmlIgnore()> _
  Public Property TagId() As EPCEncoding
    Get
      Return mTagId
    End Get
    Set(ByVal Value As EPCEncoding)
      ' Setting a tag replaces mEPCData with the tag's full hex string, so the string form follows
      ' the tag.
      If Value Is Nothing Then
        mTagId = Nothing
        mEPCData = Nothing
      Else
        mTagId = Value
        mEPCData = mTagId.GetHexStringFull()
      End If
    End Set
  End Property

  <XmlIgnore()> _
  Public ReadOnly Property BRIREZOTag() As BRIREZO96
    Get
      ' Returns Nothing when there is no tag or when the tag uses another encoding.
      Return TryCast(TagId, BRIREZO96)
    End Get
  End Property

  <XmlElement("TagId")> _
  Protected Property XmlTagId() As String
    Get
      Return mTagId.ToString
    End Get
    Set(ByVal Value As String)
      ' Parses straight into the backing field and skips the TagId setter, so mEPCData is not
      ' changed. A value that cannot be parsed leaves no tag.
      mTagId = Nothing
      Value.TryParse(mTagId)
    End Set
  End Property

#End Region ' TagId To/From EPCData

  ' This property is read-only, it provides a convenience function.
  Public ReadOnly Property TagAsString() As String
    Get
      ' Uses the tag URI of a parsed tag, and otherwise falls back to the raw EPC string, which
      ' may itself be Nothing.
      If mTagId IsNot Nothing Then
        Return mTagId.GetTagUriString
      End If
      Return mEPCData
    End Get
  End Property

  <XmlElement(IsNullable:=True, Order:=2)> _
  Public StationName As String

  <XmlElement(Order:=3)> _
  Public ReaderId As Integer

  <XmlElement(Order:=4)> _
  Public Antenna As Integer

  <XmlElement(Order:=5)> _
  Public ObsType As ObservationType

  Public ReadOnly Property ObsTypeAsChar() As Char
    Get
      Return ObservationTypeToChar(ObsType)
    End Get
  End Property

  Public Sub SetObsType(ByVal value As Char)
    ' Any other character, such as a lower-case 'v' or '?', becomes Unknown, so '?' round-trips
    ' through ObservationTypeToChar.
    Select Case value
      Case "I"c : ObsType = ObservationType.Initialize
      Case "F"c : ObsType = ObservationType.FailedTag
      Case "V"c : ObsType = ObservationType.Visibility
      Case "K"c : ObsType = ObservationType.Kill
      Case Else : ObsType = ObservationType.Unknown
    End Select
  End Sub

  <XmlElement(Order:=6)> _
  Public ErrorCode As Integer

  <XmlElement(IsNullable:=True, Order:=7)> _
  Public Code1 As String

  <XmlElement(IsNullable:=True, Order:=8)> _
  Public DeviceSerialNumber As String

  Public Sub New()
    ' Does nothing.
  End Sub

  Public Sub New(ByVal Timestamp As Date, ByVal EPCData As String, ByVal StationName As String, _
                 ByVal ReaderId As Integer, ByVal Antenna As Integer, ByVal ObsType As ObservationType)
    Me.Timestamp = Timestamp
    ' Assigned through the property, so the string is parsed into a tag when possible.
    Me.EPCData = EPCData
    Me.StationName = StationName
    Me.ReaderId = ReaderId
    Me.Antenna = Antenna
    Me.ObsType = ObsType
  End Sub

  Public Sub New(ByVal Timestamp As Date, ByVal TagId As EPCEncoding, ByVal StationName As String, _
                 ByVal ReaderId As Integer, ByVal Antenna As Integer, ByVal ObsType As ObservationType)
    Me.Timestamp = Timestamp
    Me.TagId = TagId
    Me.StationName = StationName
    Me.ReaderId = ReaderId
    Me.Antenna = Antenna
    Me.ObsType = ObsType
  End Sub

  Public Overrides Function ToString() As String
    ' ObsType prints as its enum name, not its letter, and values that are Nothing print as empty
    ' text.
    Return String.Format(ToStringFormat, Timestamp, TagAsString, _
                    StationName, ReaderId, Antenna, ObsType, ErrorCode.ToString(), _
                    Code1, DeviceSerialNumber)
  End Function

#Region " XML Serialization "

  Const ToStringFormat As String = "TagObservation: {0}, {1}, {2}, {3}, {4}, {5}, {6}, {7}, {8}"

#End Region ' XML Serialization

End Class
