' Registers one shared instance with NonEPCTagFactory and handles BRIREZO-96 tags: it claims three
' AFI values and the full BRIREZO-96 URN. It builds tags from PC and EPC words only when
' IsValidGen2PC and IsValid pass, and it leaves URI parsing to BRIREZO96.
Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.GalaxyTrack.IxreLia.MelleLio

''' <summary>
'''   Creates Non-EPC BRIREZO96 Tags.
''' </summary>
<CLSCompliant(False)> _
Public Class BRIREZO96Factory : Inherits NonEPCTagSubFactory

    Protected Shared mInstance As New BRIREZO96Factory()

    Protected Sub New()
    End Sub

    Public Shared ReadOnly Property Instance() As BRIREZO96Factory
        Get
            Return mInstance
        End Get
    End Property

    Public Shared Sub Register()
        NonEPCTagFactory.Register(mInstance)
    End Sub

    Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
        Select Case AFI
            Case AFI_NONSTD_PLUS_IPX_MANF, AFI_NONSTD_PLUS_IPX_PROD, AFI_NONSTD
                Return True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' Only the full urn:mellelio:tag: form matches here, not the short BRIREZO-96: form.
    ''' </summary>
    Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
        ' Only a BRIREZO-96 tag URI matches, so other tag types go to their own factories.
        Return Regex.IsMatch(Uri, BRIREZO96.UriRegexPatternTag)
    End Function

    ''' <summary>
    ''' The bit count is always NumBits_BRIREZO96, whatever the length of EPCData.
    ''' </summary>
    Public Overloads Overrides Function Create(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
        Return Create(NumBits_BRIREZO96, Gen2PC, EPCData)
    End Function

    Public Overloads Overrides Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As NonEPCTag
        ' The NumBits argument is not used. Any PC that passes IsValidGen2PC has AFI 0x10-0x12, so
        ' the constructor does not throw, and bad EPC content gives Nothing.
        If Not BRIREZO96.IsValidGen2PC(Gen2PC) Then Return Nothing
        Dim lobj As BRIREZO96 = New BRIREZO96(Gen2PC, EPCData)
        If Not lobj.IsValid() Then lobj = Nothing
        Return lobj
    End Function

    Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
        ' Unlike Create, a bad URI throws here instead of returning Nothing.
        Return BRIREZO96.ParseTagEncodingURI(Uri)
    End Function

End Class
