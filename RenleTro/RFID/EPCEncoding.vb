Namespace RFID.EPCglobal.TDS

    ''' <summary>
    ''' A tag's EPC memory (PC word and EPC words) seen through an encoding scheme. Fields are
    ''' addressed by bit: bit 0 is the most significant bit of the first EPC word.
    ''' </summary>
    <CLSCompliant(False)>
    Public MustInherit Class EPCEncoding
        ''' <summary>
        ''' Converters that let a field be read or written as a date or as text. A date decoder
        ''' receives the field value narrowed to 16 bits, so a date field holds at most 16 bits of
        ''' value. A numeric converter passes the full UInt64 both ways.
        ''' </summary>
        Public Delegate Function DateDecoderDelegate(ByVal Value As UInt16) As Date
        Public Delegate Function DateEncoderDelegate(ByVal Value As Date) As UInt16
        Public Delegate Function NumericDecoderDelegate(ByVal Value As UInt64) As String
        Public Delegate Function NumericEncoderDelegate(ByVal Value As String) As UInt64

        ''' <summary>
        ''' The Gen-2 PC word. AFI reads its low byte through GetAFIFromPC. Constructors set it
        ''' together with mEPCData and mNumBits, as EPCMemory's constructor does.
        ''' </summary>
        Protected mProtocolControl As UInt16
        ''' <summary>
        ''' The EPC words, without the PC word. Field bit 0 is the top bit of word 0, and each word
        ''' carries 16 field bits in order from its most significant bit down.
        ''' </summary>
        Protected mEPCData As UInt16()
        ''' <summary>
        ''' The bit length the scheme claims. EPCMemory sets it to words × 16, and NonEPCTag may set
        ''' fewer bits than its words hold. CheckField bounds fields by the word array, not by this
        ''' value.
        ''' </summary>
        Protected mNumBits As Integer

        ''' <summary>
        ''' The scheme-specific tail of the tag URI. GetTagUriString puts UriTagPrefix in front of
        ''' it.
        ''' </summary>
        Public MustOverride Function GetEncodingString() As String
        ''' <summary>
        ''' The scheme name that every field exception from this class puts at the start of its
        ''' message.
        ''' </summary>
        Protected MustOverride ReadOnly Property _EncodingScheme() As String
        Public MustOverride ReadOnly Property UriTagPrefix() As String

        Public ReadOnly Property NumBits() As Integer
            Get
                Return mNumBits
            End Get
        End Property

        Public ReadOnly Property ProtocolControl() As UInt16
            Get
                Return mProtocolControl
            End Get
        End Property

        Public ReadOnly Property AFI() As Byte
            Get
                Return GetAFIFromPC(mProtocolControl)
            End Get
        End Property

        Public Function GetEPCData() As UInt16()
            ' Returns a copy, so changes the caller makes to the array never reach this encoding.
            Return CType(mEPCData.Clone(), UInt16())
        End Function

        Public Shared Function CreateEPCDataArray(ByVal NumWords As Integer) As UInt16()
            ' The VB upper bound is NumWords - 1, so a NumWords of 0 gives an empty array.
            Return New UInt16(NumWords - 1) {}
        End Function

        ''' <summary>The EPC words as hex, four digits a word.</summary>
        Public Function GetHexString() As String
            ' Four hex digits per word with no separator: words &H3034 and &H001F give "3034001F".
            Return Utility.ArrayEx.AsString(mEPCData, "X4", "")
        End Function

        ''' <summary>The PC word, ".", then the EPC words: the form EPCEncodingFactory.TryParseHex reads.</summary>
        Public Function GetHexStringFull() As String
            Return mProtocolControl.ToString("X4") & "." & GetHexString()
        End Function

        Public Function GetTagUriString() As String
            Return UriTagPrefix & GetEncodingString()
        End Function

        Public Overrides Function ToString() As String
            Return GetTagUriString()
        End Function

#Region " Bit fields "
        ''' <summary>
        ''' Builds the value most significant bit first. Bit b comes from word b \ 16, shifted down
        ''' by 15 - b Mod 16. For example, StartBit 14 and NumBits 4 over words &amp;H0003,
        ''' &amp;HC000 take the low two bits of word 0 and the top two bits of word 1, giving binary
        ''' 1111 = 15.
        ''' </summary>
        Public Function GetEPCField(ByVal Name As String, ByVal StartBit As Integer, ByVal NumBits As Integer) As UInt64
            ' Position errors throw ArgumentOutOfRangeException before any word is read.
            CheckField(Name, StartBit, NumBits)
            Dim Value As UInt64 = 0
            For b As Integer = StartBit To StartBit + NumBits - 1
                Value = (Value << 1) Or CULng((mEPCData(b \ 16) >> (15 - b Mod 16)) And 1)
            Next
            Return Value
        End Function

        ''' <summary>
        ''' The limits are inclusive, and a value outside them throws EPCFieldOutOfRangeException
        ''' carrying the scheme, field name and limits.
        ''' </summary>
        Public Function GetEPCField(ByVal Name As String, ByVal StartBit As Integer, ByVal NumBits As Integer, ByVal Min As UInt64, ByVal Max As UInt64) As UInt64
            Dim Value As UInt64 = GetEPCField(Name, StartBit, NumBits)
            If Value < Min OrElse Max < Value Then Throw New EPCFieldOutOfRangeException(_EncodingScheme, Name, Value, Min, Max)
            Return Value
        End Function

        Public Function GetEPCField(ByVal Name As String, ByVal StartBit As Integer, ByVal NumBits As Integer, ByVal Decoder As DateDecoderDelegate) As Date
            Return Decoder(CUShort(GetEPCField(Name, StartBit, NumBits)))
        End Function

        Public Function GetEPCField(ByVal Name As String, ByVal StartBit As Integer, ByVal NumBits As Integer, ByVal Decoder As NumericDecoderDelegate) As String
            Return Decoder(GetEPCField(Name, StartBit, NumBits))
        End Function

        ''' <summary>
        ''' Reports a range failure as False instead of throwing, but a bad position still throws
        ''' from CheckField.
        ''' </summary>
        Public Function IsEPCFieldInRange(ByVal Name As String, ByVal StartBit As Integer, ByVal NumBits As Integer, ByVal Min As UInt64, ByVal Max As UInt64) As Boolean
            Dim Value As UInt64 = GetEPCField(Name, StartBit, NumBits)
            Return Min <= Value AndAlso Value <= Max
        End Function

        ''' <summary>
        ''' Writes from the field's last bit back to its first, taking Value's low bit each time.
        ''' Each bit is set or cleared on its own, so other bits that share a word with the field
        ''' keep their values.
        ''' </summary>
        Public Sub SetEPCField(ByVal Name As String, ByVal StartBit As Integer, ByVal NumBits As Integer, ByVal Min As UInt64, ByVal Max As UInt64, ByVal Value As UInt64)
            ' The range check comes before the position check, so an out-of-range value is
            ' reported even when the position is also bad.
            If Value < Min OrElse Max < Value Then Throw New EPCFieldOutOfRangeException(_EncodingScheme, Name, Value, Min, Max)
            CheckField(Name, StartBit, NumBits)
            ' The value must fit the width: NumBits 4 with Value 16 fails with limits 0 to 15. The
            ' NumBits < 64 guard is needed because .NET masks a UInt64 shift count to six bits, so
            ' Value >> 64 would return Value itself.
            If NumBits < 64 AndAlso (Value >> NumBits) <> 0 Then Throw New EPCFieldOutOfRangeException(_EncodingScheme, Name, Value, 0, (1UL << NumBits) - 1UL)
            For b As Integer = StartBit + NumBits - 1 To StartBit Step -1
                ' 1 << 15 is at most 32768, so the mask always fits a UInt16.
                Dim Mask As UInt16 = CUShort(1 << (15 - b Mod 16))
                If (Value And 1UL) = 1UL Then mEPCData(b \ 16) = mEPCData(b \ 16) Or Mask Else mEPCData(b \ 16) = mEPCData(b \ 16) And Not Mask
                Value >>= 1
            Next
        End Sub

        Public Sub SetEPCField(ByVal Name As String, ByVal StartBit As Integer, ByVal NumBits As Integer, ByVal Encoder As DateEncoderDelegate, ByVal Value As Date)
            ' Passes the full UInt64 range, so only the bit-width check limits what the encoder
            ' may return.
            SetEPCField(Name, StartBit, NumBits, UInt64.MinValue, UInt64.MaxValue, Encoder(Value))
        End Sub

        Public Sub SetEPCField(ByVal Name As String, ByVal StartBit As Integer, ByVal NumBits As Integer, ByVal Encoder As NumericEncoderDelegate, ByVal Value As String)
            SetEPCField(Name, StartBit, NumBits, UInt64.MinValue, UInt64.MaxValue, Encoder(Value))
        End Sub

        Private Sub CheckField(ByVal Name As String, ByVal StartBit As Integer, ByVal NumBits As Integer)
            ' A field may span word boundaries, but it must be 1 to 64 bits wide and lie within
            ' the word array's bits.
            If StartBit < 0 OrElse NumBits < 1 OrElse NumBits > 64 OrElse StartBit + NumBits > mEPCData.Length * 16 Then
                Throw New ArgumentOutOfRangeException(Name, String.Format("bits {0}+{1} are outside the {2}-bit tag", StartBit, NumBits, mEPCData.Length * 16))
            End If
        End Sub
#End Region

    End Class

End Namespace
