' Plugs BRIREZO96 tags into the shared NonEPCTagFactory through one shared instance. Register
' hands that instance to NonEPCTagFactory, and the shared factory can then ask it to check AFI
' bytes and URI strings, build tags from a Gen2 PC plus EPC words, or parse a URI. Create returns
' Nothing instead of throwing when the PC fails BRIREZO96's check or the built tag reports itself
' invalid.
Option Explicit On
Option Strict On

Imports RenleTro.RFID.EPCglobal.TDS

<CLSCompliant(False)> _
Public Class BRIREZO96Factory
  Inherits NonEPCTagSubFactory

  Protected Shared mInstance As New BRIREZO96Factory       ' <- Thread-safe but not doubly-lockable.

  ''' <summary>
  ''' Being Protected, outside code cannot make more instances; only derived classes can.
  ''' </summary>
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
      ' Any other byte, including zero, is rejected.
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
    Return Create(BRIREZO96.NumBits, Gen2PC, EPCData)
  End Function

  Public Overrides Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
    ' The PC is checked before a tag is built, so a mismatched PC costs no construction.
    If Not BRIREZO96.IsValidGen2PC(Gen2PC) Then Return Nothing
    Dim tag As New BRIREZO96(Gen2PC, EPCData)
    ' Callers must test the result for Nothing.
    If Not tag.IsValid() Then tag = Nothing
    Return tag
  End Function

  Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
    Return BRIREZO96.ParseTagEncodingURI(Uri)
  End Function

End Class
