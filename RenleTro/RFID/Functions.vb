Namespace RFID.EPCglobal.TDS

    ''' <summary>Gen-2 protocol control (PC) word: EPC length in words (bits 15-11), NSI toggle (bit 8), AFI (bits 7-0).</summary>
    <CLSCompliant(False)>
    Public Module Functions
        ' Non-EPC (ISO) AFI base that a locked, privacy-on MelleLio tag carries; the filter goes in the low bits.
        Public Const AFI_LOCKED_PRIVACY_ON As Byte = &H10

        Public Function WordsForNumBits(ByVal NumBits As Integer) As Integer
            Return (NumBits + 15) \ 16
        End Function

        Public Function EncodeProtocolControl(ByVal NumWords As Integer, ByVal NSIToggle As Boolean, ByVal AFI As Byte) As UInt16
            Return CUShort((NumWords << 11) Or If(NSIToggle, &H100, 0) Or AFI)
        End Function

        Public Function GetAFIFromPC(ByVal PC As UInt16) As Byte
            Return CByte(PC And &HFF)
        End Function

        Public Function GetNumWordsFromPC(ByVal PC As UInt16) As Integer
            Return PC >> 11
        End Function

        Public Function GetNSIToggleBitFromPC(ByVal PC As UInt16) As Boolean
            Return (PC And &H100) <> 0
        End Function
    End Module

End Namespace
