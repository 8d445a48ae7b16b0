' Field names, bit layout and URI pieces of BRIREZO96.
' EPC bits (bit 0 = MSB of the first EPC word): 0-39 encoding head (zero), 40-47 reserved (zero),
' 48-63 mfr date (7-bit year offset from MinMfrYear, 9-bit day of year), 64-95 serial (8-bit alpha
' code, 0 for a numeric-only serial, then 24-bit number); the unique id is date and serial, 48-95.
Partial Public Class BRIREZO96
    Public Const Num16bitWords As Integer = NumBits \ 16
    Public Const UriRegexPattern As String = UriRegexPatternTag
    Public Const UriScheme As String = "urn:"
    Public Const UriNid As String = MelleLio.MelleLioTag.UrnMelleLioNamespaceId & ":tag"
    Public Const TagEncodingDelim As Char = ":"c
    Public Const EncodingDelim As Char = "."c

    Public Const FilterValueComponentName As String = "FilterValue"
    Public Const TagEncodingComponentName As String = "TagEncoding"
    Public Const ReservedComponentName As String = "Reserved"
    Public Const MfrDateComponentName As String = "MfrDate"
    Public Const SerialNumberComponentName As String = "SerialNumber"
    Public Const SerialAlphaCodeComponentName As String = "SerialAlphaCode"
    Public Const SerialNumericComponentName As String = "SerialNumeric"
    Public Const UniqueIdComponentName As String = "UniqueId"

    Public Const EncodingStartBit As Integer = 0
    Public Const EncodingStopBit As Integer = 40
    Public Const MinEncodingValue As UInt64 = 0
    Public Const MaxEncodingValue As UInt64 = 0
    Public Const ReservedStartBit As Integer = 40
    Public Const ReservedStopBit As Integer = 48
    Public Const MinReservedValue As UInt64 = 0
    Public Const MaxReservedValue As UInt64 = 0
    Public Const MfrDateStartBit As Integer = 48
    Public Const MfrDateStopBit As Integer = 64
    Public Const SerialNumberStartBit As Integer = 64
    Public Const SerialNumberStopBit As Integer = 96
    Public Const SerialAlphaCodeStartBit As Integer = 64
    Public Const SerialAlphaCodeStopBit As Integer = 72
    Public Const SerialNumericStartBit As Integer = 72
    Public Const SerialNumericStopBit As Integer = 96
    Public Const UniqueIdStartBit As Integer = 48
    Public Const UniqueIdStopBit As Integer = 96

    ' 2014-2127 are offsets 14-127 from 2000, which fill the 7 year bits.
    Public Const MinMfrYear As Integer = 2000
    Public Const MfrDate_YearShift As Integer = 9
    Public Const MfrDate_YearMask As UInt16 = &HFE00US
    Public Const MfrDate_DayMask As UInt16 = &H1FFUS
    Public Const SerialNumericValueNumBits As Integer = SerialNumericStopBit - SerialNumericStartBit
    Public Const SerialNumericOnlyValueNumBits As Integer = SerialNumericValueNumBits
    Public Const SerialNumericMask As UInt64 = (1UL << SerialNumericValueNumBits) - 1UL
End Class
