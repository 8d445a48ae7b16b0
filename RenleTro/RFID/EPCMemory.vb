Namespace RFID.EPCglobal.TDS

    ''' <summary>Tag memory as read: PC word and EPC words, with no scheme of its own (EPC raw URI form).</summary>
    <CLSCompliant(False)>
    Public Class EPCMemory : Inherits EPCEncoding
        Public Const RawUriPrefix As String = "urn:epc:raw:"

        Protected Sub New()
        End Sub

        Public Sub New(ByVal ProtocolControl As UInt16, ByVal EPCData As UInt16())
            mProtocolControl = ProtocolControl
            mEPCData = CType(EPCData.Clone(), UInt16())
            mNumBits = EPCData.Length * 16
        End Sub

        Public ReadOnly Property NumWords() As Integer
            Get
                Return mEPCData.Length
            End Get
        End Property

        ''' <summary>PC word followed by the EPC words, as written to the EPC bank from word 1.</summary>
        Public Function GetFullData() As UInt16()
            Dim Data(mEPCData.Length) As UInt16
            Data(0) = mProtocolControl
            mEPCData.CopyTo(Data, 1)
            Return Data
        End Function

        Public Function GetFullDataAsBytes() As Byte()
            Using Writer As New Utility.ByteWriter()
                Writer.Write(GetFullData())
                Return Writer.Data()
            End Using
        End Function

        Public Overloads Function Equals(ByVal Other As EPCMemory) As Boolean
            Return Compare(Me, Other) = 0
        End Function

        ''' <summary>Orders by PC word, then EPC words; Nothing sorts first.</summary>
        Public Shared Function Compare(ByVal v1 As EPCMemory, ByVal v2 As EPCMemory) As Integer
            If v1 Is Nothing OrElse v2 Is Nothing Then Return If(v1 Is Nothing, 0, 1) - If(v2 Is Nothing, 0, 1)
            Dim c As Integer = v1.mProtocolControl.CompareTo(v2.mProtocolControl)
            For i As Integer = 0 To Math.Min(v1.mEPCData.Length, v2.mEPCData.Length) - 1
                If c <> 0 Then Exit For
                c = v1.mEPCData(i).CompareTo(v2.mEPCData(i))
            Next
            If c = 0 Then c = v1.mEPCData.Length.CompareTo(v2.mEPCData.Length)
            Return c
        End Function

        ''' <summary>Raw URI body: bit length, the AFI when the toggle bit is set, then the hex.</summary>
        Public Overrides Function GetEncodingString() As String
            Dim AFIPart As String = If(GetNSIToggleBitFromPC(mProtocolControl), "x" & AFI.ToString("X2") & ".", "")
            Return String.Format("{0}.{1}x{2}", NumBits, AFIPart, GetHexString())
        End Function

        Protected Overrides ReadOnly Property _EncodingScheme() As String
            Get
                Return "raw"
            End Get
        End Property

        Public Overrides ReadOnly Property UriTagPrefix() As String
            Get
                Return RawUriPrefix
            End Get
        End Property
    End Class

    ''' <summary>A tag whose PC toggle bit is set: its AFI, not an EPC header, names its scheme.</summary>
    <CLSCompliant(False)>
    Public MustInherit Class NonEPCTag : Inherits EPCMemory
        Protected Sub New()
        End Sub

        Protected Sub InitNonEPCTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData As UInt16())
            If EPCData Is Nothing OrElse EPCData.Length <> WordsForNumBits(NumBits) Then
                Throw New ArgumentException(String.Format("{0} bits need {1} EPC words", NumBits, WordsForNumBits(NumBits)), "EPCData")
            End If
            mNumBits = NumBits
            mProtocolControl = Gen2PC
            mEPCData = CType(EPCData.Clone(), UInt16())
        End Sub
    End Class

End Namespace
