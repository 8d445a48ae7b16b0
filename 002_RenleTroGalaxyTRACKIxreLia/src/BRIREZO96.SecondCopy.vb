' Represents a 96-bit BRIREZO tag on top of MelleLioTag. The filter value lives in the AFI bits of
' the Gen2 protocol-control word, while the manufacture date and serial number are packed into EPC
' words by shared encode, decode and validate helpers that the property getters and setters pass
' to GetEPCField and SetEPCField. Tags arrive three ways: typed constructors, which run each
' setter's validation; the raw PC-plus-EPC constructor, which the factory follows with IsValid;
' and hex or URI parsers, which hand off to EPCEncodingFactory and cast the result. Ordering and
' equality go through EPCMemory.Compare on the underlying memory.
Imports MelleLioTag = RenleTro.GalaxyTrack.IxreLia.MelleLio.MelleLioTag
Imports EPCMemory = RenleTro.RFID.EPCglobal.TDS.EPCMemory
Imports EPCEncoding = RenleTro.RFID.EPCglobal.TDS.EPCEncoding
Imports EPCEncodingFactory = RenleTro.RFID.EPCglobal.TDS.EPCEncodingFactory
Imports EPCFieldInvalidException = RenleTro.RFID.EPCglobal.TDS.EPCFieldInvalidException
Imports EPCFieldOutOfRangeException = RenleTro.RFID.EPCglobal.TDS.EPCFieldOutOfRangeException
Imports EPCUriInvalidException = RenleTro.RFID.EPCglobal.TDS.EPCUriInvalidException
Imports RTFunc = RenleTro.RFID.EPCglobal.TDS.Functions
Imports RenleTro.Utility

<CLSCompliant(False)> Public Class BRIREZO96 : Inherits MelleLioTag : Implements IComparable(Of BRIREZO96), IEquatable(Of BRIREZO96)

    ''' <summary>
    ''' Copies another tag by re-reading its protocol-control word and EPC data, so the copy passes
    ''' the same AFI check as a tag read from a reader.
    ''' </summary>
    Public Sub New(ByVal BRIREZOTag As BRIREZO96)
        Me.New(BRIREZOTag.ProtocolControl, BRIREZOTag.GetEPCData)
    End Sub

    ''' <summary>
    ''' The base is built with the AFI for FilterValue, then the three setters run in order. Each
    ''' setter validates, so a date before 2014-01-01 or after 2127-12-31, or a malformed serial,
    ''' throws from the constructor.
    ''' </summary>
    Public Sub New(ByVal FilterValue As FilterValues, ByVal MfrDate As Date, ByVal SerialNumber As String)
        MyBase.New(NumBits, FilterValueToAFI(FilterValue)) : Me.FilterValue = FilterValue : Me.MfrDate = MfrDate : Me.SerialNumber = SerialNumber
    End Sub

    ''' <summary>
    ''' ParseTagEncodingURI builds tags through this constructor. Its regex lets dates such as
    ''' 2015-2-30 through, and the exact parse below then rejects them.
    ''' </summary>
    Public Sub New(ByVal FilterValue As FilterValues, ByVal MfrDateString As String, ByVal SerialNumber As String)
        MyBase.New(NumBits, FilterValueToAFI(FilterValue))
        Try
            Me.FilterValue = FilterValue
            Dim MfrDate As New Date

            Try
                ' Uses the exact format yyyy-M-d, which takes a month and day of one or two digits
                ' as the URI pattern does. Any parse failure surfaces as EPCFieldInvalidException
                ' naming the date field.
                MfrDate = Date.ParseExact(MfrDateString, "yyyy-M-d", Nothing, Globalization.DateTimeStyles.None)
            Catch ex As Exception
                Throw New EPCFieldInvalidException(EncodingScheme, NameOf(mfrDate).RemoveQuotes, MfrDateString)
            End Try

            Me.MfrDate = MfrDate
            Me.SerialNumber = SerialNumber
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Only AFI 0x10-0x12 are accepted, which are filter values 0-2 after FilterValueToAFI. For
    ''' example, a PC carrying AFI 0x13 (filter 3) throws ArgumentException before any EPC data is
    ''' stored. The EPC words are not checked here; the factory runs IsValid afterwards.
    ''' </summary>
    Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
        Dim AFI As Byte = RTFunc.GetAFIFromPC(Gen2PC)

        Select Case AFI
            Case &H10 To &H12
                'valid filter types

            Case Else 'invalid filter type
                Dim msg = String.Format(ProtocolControlInvalidMsgFormat, Gen2PC, AFI)
                Throw New ArgumentException(msg, NameOf(Gen2PC))
        End Select

        InitMelleLioTag(NumBits, Gen2PC, EPCData)
    End Sub

    Public Property FilterValue() As FilterValues
        Get
            ' The filter is the low three bits of the AFI, so AFI 0x12 reads as Pallet. Any
            ' three-bit value then passes ValidateFilterValue.
            Dim Value = AFIToFilterValue(AFI)
            ValidateFilterValue(Value)
            Return Value
        End Get
        Set(ByVal Value As FilterValues)
            ValidateFilterValue(Value)
            ' Setting rebuilds the whole protocol-control word, recomputing the word count and
            ' toggle bit along with the AFI.
            mProtocolControl = FilterValueToGen2PC(Value)
        End Set
    End Property

    Public Property Reserved_1() As Byte
        Get
            Return CByte(DirectCast(Me, EPCEncoding).GetEPCField(NameOf(Reserved_1).RemoveUnderscores, 36, 40, 44, 48))
        End Get
        Set(ByVal Value As Byte)
            DirectCast(Me, EPCEncoding).SetEPCField(NameOf(Reserved_1).RemoveUnderscores, 52, 56, 60, 64, Value)
        End Set
    End Property

    Public Property MfrDate() As Date
        Get
            Return DirectCast(Me, EPCEncoding).GetEPCField(NameOf(mfrDate).RemoveQuotes, 68, 72, AddressOf DecodeMfrDate)
        End Get
        Set(ByVal Value As Date)
            DirectCast(Me, EPCEncoding).SetEPCField(NameOf(mfrDate).RemoveQuotes, 76, 80, AddressOf EncodeMfrDate, Value)
        End Set
    End Property

    Public ReadOnly Property YearValue() As Byte
        Get
            ' Gives the year as an offset from 2000, for example 14 for a 2014 date. It decodes
            ' MfrDate first, so it throws wherever MfrDate does.
            Return (MfrDate.Year - 2000)
        End Get
    End Property

    Public ReadOnly Property DayOfYear() As UInt16
        Get
            Return MfrDate.DayOfYear
        End Get
    End Property

    Public Property SerialNumber() As String
        Get
            Return DirectCast(Me, EPCEncoding).GetEPCField(NameOf(serialNumber).RemoveQuotes, 88, 92, AddressOf DecodeSerialNumber)
        End Get
        Set(ByVal Value As String)
            DirectCast(Me, EPCEncoding).SetEPCField(NameOf(serialNumber).RemoveQuotes, NumBits, 100, AddressOf EncodeSerialNumber, Value)
        End Set
    End Property

    Public ReadOnly Property SerialAlphaCode() As Char
        Get
            ' Reads the decoded serial. The first character is the alpha code when one is present;
            ' a numeric-only serial such as 1234567 yields ChrW(0).
            Dim c As Char = SerialNumber(0)

            If Char.IsLetter(c) = True Then Return c

            Return ChrW(0)
        End Get
    End Property

    Public ReadOnly Property SerialAlphaCodeValue() As Byte
        Get
            Return CByte(DirectCast(Me, EPCEncoding).GetEPCField(NameOf(SerialAlphaCodeValue).RemoveUnderscores, 112, 116, 120, 124))
        End Get
    End Property

    Public ReadOnly Property SerialNumericValue() As UInt32
        Get
            Return CType(DirectCast(Me, EPCEncoding).GetEPCField(NameOf(SerialNumericValue).RemoveUnderscores, 128, 132, 136, 140), UInt32)
        End Get
    End Property

    Public ReadOnly Property UniqueId() As UInt64
        Get
            Dim Value As UInt64 = DirectCast(Me, EPCEncoding).GetEPCField(NameOf(uniqueId).RemoveQuotes, 144, 148)
            Return Value
        End Get
    End Property

    Public ReadOnly Property UniqueData() As String
        Get
            Return String.Format(UniqueDataFormatString, MfrDate, SerialNumber)
        End Get
    End Property

    Public Overrides Function GetEncodingString() As String
        ' Combines the filter value with UniqueData, so this string needs both MfrDate and
        ' SerialNumber to decode without error.
        Return String.Format(EPCEncodingStringFormat, FilterValue, UniqueData)
    End Function

    Public Function GetDisplayString() As String
        Return UniqueData
    End Function

    Public Function CompareTo(ByVal obj As Object) As Integer
        ' An argument that is not a MelleLioTag becomes Nothing through TryCast and is compared as
        ' Nothing.
        Return Compare(Me, TryCast(obj, MelleLioTag))
    End Function

    Public Function CompareTo(ByVal other As BRIREZO96) As Integer Implements IComparable(Of BRIREZO96).CompareTo
        Return Compare(Me, other)
    End Function

    Overloads Function Equals(ByVal other As BRIREZO96) As Boolean Implements IEquatable(Of BRIREZO96).Equals
        ' Two tags are equal when their memory compares equal under EPCMemory.Compare, not by
        ' comparing decoded fields.
        Return Compare(Me, other) = 0
    End Function

    Overloads Shared Function Compare(ByVal v1 As MelleLioTag, ByVal v2 As MelleLioTag) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function

    Public Function IsValid() As Boolean
        Dim Valid As Boolean = True

        ' Runs three checks in order and stops at the first failure: the reserved field's range,
        ' then the day inside the encoded date, then the alpha byte and numeric range of the
        ' encoded serial. The date and serial checks use the non-throwing helpers on raw encoded
        ' values.
        Valid = Me.IsEPCFieldInRange(NameOf(Reserved_1).RemoveUnderscores, 160, 164, 168, 172)
        If True = Valid Then Valid = IsMfrDateValid(CUShort(DirectCast(Me, EPCEncoding).GetEPCField(NameOf(mfrDate).RemoveQuotes, 176, 180)))
        If True = Valid Then Valid = IsSerialNumberValid(DirectCast(Me, EPCEncoding).GetEPCField(NameOf(serialNumber).RemoveQuotes, 184, 188))
        Return Valid
    End Function

    Shared Function TryConvertTagDataToBRIREZO96(ByVal Data() As UInt16) As BRIREZO96
        ' Data is a full memory dump of TotalDataWordCount words. The PC word at PCIDX gives where
        ' the EPC words start and how many there are. Null input or the wrong length returns
        ' Nothing.
        If Data Is Nothing Then Return Nothing
        If Data.Length <> TotalDataWordCount Then Return Nothing

        Dim Gen2PC As UShort = Data(PCIDX)
        Dim EPCData() As UShort = Data.GetSubset(RTFunc.GetEPCStartIDXFromPC(Gen2PC), RTFunc.GetNumEPCWordsFromPC(Gen2PC))

        Return TryConvertTagDataToBRIREZO96(Gen2PC, EPCData)
    End Function

    Shared Function TryConvertTagDataToBRIREZO96(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As BRIREZO96
        If EPCData Is Nothing Then Return Nothing
        ' Requires exactly EPCWordCount words. TryCast returns Nothing when the factory recognises
        ' the data as another encoding.
        If EPCData.Length <> EPCWordCount Then Return Nothing

        Return TryCast(TryConvertTagDataToEPCEncoding(Gen2PC, EPCData), BRIREZO96)
    End Function

    Shared Function TryConvertTagHexToBRIREZO96(ByVal HexString As String) As BRIREZO96
        If String.IsNullOrEmpty(HexString) Then Return Nothing
        Return TryCast(TryConvertTagHexToEPCEncoding(HexString), BRIREZO96)
    End Function

    Shared Function TryConvertRawURItoBRIREZO96(ByVal RawURI As String) As BRIREZO96
        If String.IsNullOrEmpty(RawURI) Then Return Nothing
        Return TryCast(TryConvertRawURIToEPCEncoding(RawURI), BRIREZO96)
    End Function

    Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
        Try
            Dim encoding As EPCEncoding = Nothing
            Dim success As Boolean = EPCEncodingFactory.TryParseHex(TagHex, encoding)
            Return encoding
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCEncoding
        Try
            ' Builds the string TryParseHex reads: the PC in hex, then HexEncodingPrefix, then the
            ' EPC words joined with no separator. The Boolean result is not consulted; the out
            ' value is returned as it stands, and any exception returns Nothing.
            Dim Hex As String = Gen2PC.ToString(HexWordFormat) & HexEncodingPrefix & EPCData.AsString(HexWordFormat, "")
            Dim encoding As EPCEncoding = Nothing
            Dim success As Boolean = EPCEncodingFactory.TryParseHex(Hex, encoding)
            Return encoding
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
        Try
            Dim encoding As EPCEncoding = Nothing
            Dim success As Boolean = EPCEncodingFactory.TryParseRawUri(RawURI, encoding)
            Return encoding
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Shared Function ParseTagEncodingURI(ByVal Uri As String) As BRIREZO96
        Dim Tag As BRIREZO96

        ' Short form "BRIREZO-96:..." is expanded to the full URN before the full pattern is
        ' applied.
        If (System.Text.RegularExpressions.Regex.IsMatch(Uri, UriRegexPatternTagShort)) Then Uri = MelleLio.MelleLioTag.UrnTagPrefix & Uri

        ' The (?i) flag covers only the prefix, so the body is case-sensitive. A lower-case alpha
        ' code such as b000123 therefore fails to match.
        Dim UriMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(Uri, UriRegexPatternTag)

        If UriMatch.Success Then
            ' The matched URI is split on the URN field marker. The values part is split on the
            ' component separator, and fixed indices pick out the filter, date and serial.
            Dim s() As String = Uri.Split(New Char() {MelleLioTag.UrnFieldMarker})
            Dim Values() As String = s(UriValuesIDX).Split(New Char() {MelleLioTag.TagComponentSeparater})
            Dim FilterValue As FilterValues = CType(Values(FilterValueIDX), Byte)
            Dim MfrDateString As String = Values(MfrDateIDX)
            Dim SerialNumber As String = Values(SerialNumberIDX)

            Try
                ' The regex only limits digit ranges, so a date such as 2015-2-30 matches it and
                ' then fails in the constructor with EPCFieldInvalidException. Exceptions from the
                ' constructor propagate unchanged.
                Tag = New BRIREZO96(FilterValue, MfrDateString, SerialNumber)
            Catch ex As Exception
                Throw ex
            End Try
        Else
            Throw New EPCUriInvalidException(EncodingScheme, Uri)
        End If

        Return Tag
    End Function

    Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As BRIREZO96) As Boolean
        Try
            ' Any failure, whether a pattern mismatch or a bad field, sets Tag to Nothing and
            ' returns False instead of throwing.
            Tag = ParseTagEncodingURI(Str)
            Return True
        Catch ex As Exception
            Tag = Nothing
            Return False
        End Try
    End Function

    Shared Function FilterValueToAFI(ByVal FilterValue As FilterValues) As Byte
        ' Sets bit 0x10 and keeps the filter in the low bits: Grouping (1) becomes 0x11 and Pallet
        ' (2) becomes 0x12.
        Return &H10 Or CType(FilterValue, Byte)
    End Function

    Shared Function AFIToFilterValue(ByVal AFI As Byte) As FilterValues
        ' Keeps only the low three bits, so 0x12 gives 2, but 0x1A also gives 2. IsValidGen2PC
        ' uses the round trip to catch cases like this.
        Return CType(AFI And &H7, FilterValues)
    End Function

    Shared Function FilterValueToGen2PC(ByVal FilterValue As FilterValues) As UInt16
        Dim EPCWords As Integer = RTFunc.WordsForNumBits(NumBits)
        ' Builds the PC from the word count for 96 bits, NSIToggleBitState and the AFI for the
        ' filter.
        Return RTFunc.EncodeProtocolControl(EPCWords, NSIToggleBitState, FilterValueToAFI(FilterValue))
    End Function

    'convert from PC Bits/BRIREZO to BRIREZO filter type
    Shared Function Gen2PCToFilterValue(ByVal Gen2PC As UInt16) As FilterValues
        Return AFIToFilterValue(RTFunc.GetAFIFromPC(Gen2PC))
    End Function

    'check if PC Bits are a known BRIREZO encoding
    Shared Function IsValidGen2PC(ByVal Gen2PC As UInt16) As Boolean
        ' Returns False for a wrong word count, a clear toggle bit, or an AFI that fails the round
        ' trip or names a filter above Pallet. For example, AFI 0x1A gives filter 2, which maps
        ' back to 0x12, not 0x1A, so it fails. AFI 0x13 round-trips, but filter 3 is above Pallet,
        ' so it fails too.
        Dim ewc As Integer = RTFunc.GetNumWordsFromPC(Gen2PC)
        Dim restOK As Boolean

        'test data size
        If ewc <> RTFunc.WordsForNumBits(NumBits) Then Return False
        'test toggle bit
        If Not RTFunc.GetNSIToggleBitFromPC(Gen2PC) Then Return False
        'test filter type
        Dim afi As Byte = RTFunc.GetAFIFromPC(Gen2PC)

        Try
            Dim ft As FilterValues = AFIToFilterValue(afi)
            If FilterValueToAFI(ft) <> afi OrElse ft > FilterValues.Pallet Then Return False
        Catch ex As Exception
            restOK = False
            Return restOK
        End Try

        Return True
    End Function

#Region " EPCEncoding Methods (for EPCEncodingFactory deserialization ie: ParseTagEncodingURI(string))"

    ''' <summary>
    ''' These overrides give the EPCEncoding machinery its scheme name and URI tag type, both
    ''' "BRIREZO-96".
    ''' </summary>
    Protected Overrides ReadOnly Property _EncodingScheme() As String
        Get
            Return EncodingScheme 'return name of encoding
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriTagType() As String
        Get
            Return UriTagType 'return name of uri tag type
        End Get
    End Property

#End Region

#Region " Data Conversion/"

    Protected Shared Sub ValidateFilterValue(ByVal FilterValue As FilterValues)
        ' Accepts 0-7, the full three-bit range including the reserved values. The narrower limits
        ' are enforced by the PC constructor and IsValidGen2PC.
        Select Case CType(FilterValue, Byte)
            Case MinFilterValue To MaxFilterValue
            Case Else
                Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(FilterValue).RemoveUnderscores, FilterValue, MinFilterValue, MaxFilterValue)
        End Select
    End Sub

    Protected Shared Function EncodeMfrDate(ByVal MfrDate As Date) As UInt16
        If (MfrDate < MinMfrDate Or MaxMfrDate < MfrDate) Then
            Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(mfrDate).RemoveQuotes, MfrDate, MinMfrDate, MaxMfrDate)
        End If

        Dim Year As Integer = MfrDate.Year
        Dim DayOfYear As Integer = MfrDate.DayOfYear
        ' Puts the year offset in the top 7 bits and the day of year in the low 9 bits. A year
        ' offset of 14 with day 64 gives 14<<9 Or 64 = 7168 + 64 = 7232; day 366 needs all 9 day
        ' bits.
        Dim EncodedDate As UInt16 = (Year - BaseYear) << 9 Or DayOfYear

        Return EncodedDate
    End Function

    Protected Shared Function IsMfrDateValid(ByVal EncodedMfrDate As UInt16) As Boolean
        Dim IsValid As Boolean = True
        Dim Day As Integer

        ' Reverses EncodeMfrDate: 7232 shifted right by 9 gives offset 14, and masking with 0x1FF
        ' gives day 64. Only the day is tested; any year offset is accepted.
        Dim YearOffset As Integer = (EncodedMfrDate >> 9)
        Dim Year As Integer = BaseYear + YearOffset
        Day = EncodedMfrDate And &H1FF

        ' Rejects day 0 and day numbers beyond the length of the decoded year: 366 is valid
        ' only when Date.IsLeapYear says so.
        Select Case Day < 1 OrElse Day > CInt(IIf(Date.IsLeapYear(Year), 366, 365))
            Case True : IsValid = False
        End Select

        Return IsValid
    End Function

    Protected Shared Function DecodeMfrDate(ByVal EncodedMfrDate As UInt16) As Date
        Dim Day As Integer

        Dim YearOffset As Integer = (EncodedMfrDate >> 9)
        Dim Year As Integer = BaseYear + YearOffset
        Day = EncodedMfrDate And &H1FF

        ' Applies the same day test as IsMfrDateValid, but a failure here throws.
        Select Case Day < 1 OrElse Day > CInt(IIf(Date.IsLeapYear(Year), 366, 365))
            Case True : Throw New EPCFieldInvalidException(EncodingScheme, NameOf(mfrDate).RemoveQuotes, EncodedMfrDate, Day.ToString)
        End Select

        Dim Epoch As New Date(Year, 1, 1)

        With Epoch
            ' Days are 1-based, so day 1 is January 1. Day 60 is February 29 in a leap year and
            ' March 1 otherwise.
            Return .AddDays(Day - 1)
        End With
    End Function

#Region " SerialNumber "

    Protected Shared Function EncodeSerialNumber(ByVal SerialNumber As String) As UInt64
        ' The minimum and maximum lengths are both 7, so only seven-character serials pass.
        If SerialNumber.Length < MinSerialNumberRefLength Then Throw New EPCFieldInvalidException(EncodingScheme, NameOf(serialNumber).RemoveQuotes, SerialNumber, String.Concat("<", MinSerialNumberRefLength.ToString))
        If SerialNumber.Length > MaxSerialNumberRefLength Then Throw New EPCFieldInvalidException(EncodingScheme, NameOf(serialNumber).RemoveQuotes, SerialNumber, String.Concat(">", MaxSerialNumberRefLength.ToString))

        Dim AlphaCode As Char = SerialNumber(0)
        Dim AlphaCodeValue As Byte = AscW(AlphaCode)
        Dim NumericValueStartIDX As Integer = 0

        ' A leading letter must be A-Z (codes 65-90). It is stored as its code, and the remaining
        ' six characters form the number. Otherwise all seven characters are parsed as the number
        ' and the alpha byte is 0.
        If Char.IsLetter(AlphaCode) = True Then
            If AlphaCodeValue < MinSerialAlphaCodeValue OrElse AlphaCodeValue > MaxSerialAlphaCodeValue Then Throw New EPCFieldInvalidException(EncodingScheme, NameOf(serialNumber).RemoveQuotes, SerialNumber, "invalid Alphacode")
            NumericValueStartIDX = 1
        Else 'leave fourth code value = 0
            NumericValueStartIDX = 0
            AlphaCodeValue = 0
        End If

        Dim NumericValue As UInt64
        Dim CanParse As Boolean = False

        Try
            ' Any parse failure, such as a non-digit or an overflow, becomes
            ' EPCFieldInvalidException with the reason "cannot parse".
            NumericValue = UInt64.Parse(SerialNumber.Substring(NumericValueStartIDX))
            CanParse = True
        Catch ex As Exception
            CanParse = False
        End Try

        If CanParse = False Then Throw New EPCFieldInvalidException(EncodingScheme, NameOf(serialNumber).RemoveQuotes, SerialNumber, "cannot parse")

        ' The two forms have disjoint ranges: 1-999999 after a letter and 1000000-9999999 without
        ' one. So A000000 and 0123456 are both rejected, and the decoder can tell the forms apart
        ' by the alpha byte alone.
        If NumericValueStartIDX = 1 Then
            If NumericValue < MinSerialNumericValue Or MaxSerialNumericValue < NumericValue Then Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(serialNumber).RemoveQuotes, SerialNumber, MinSerialNumericValue, MaxSerialNumericValue)
        Else
            If NumericValue < MinSerialNumericOnlyValue Or MaxSerialNumericOnlyValue < NumericValue Then Throw New EPCFieldOutOfRangeException(EncodingScheme, NameOf(serialNumber).RemoveQuotes, SerialNumber, MinSerialNumericOnlyValue, MaxSerialNumericOnlyValue)
        End If

        ' Places the alpha byte above the 24-bit number. B000123 gives 66<<24 Or 123 = 1107296379,
        ' and 1234567 stays 1234567. The largest number, 9999999, is below 2^24 = 16777216.
        Dim EncodedSerialNumber As UInt64 = CULng(AlphaCodeValue) << 24 Or NumericValue

        Return EncodedSerialNumber
    End Function

    Protected Shared Function IsSerialNumberValid(ByVal EncodedSerialNumber As UInt64) As Boolean
        Dim IsValid As Boolean = True
        ' This is the non-throwing counterpart of DecodeSerialNumber, used by IsValid. It
        ' separates the alpha byte from the number and applies the range for that form.
        Dim AlphaCodeValue As Byte = (EncodedSerialNumber >> 24) And SerialAlphaCodeValueMask
        Dim AlphaCode As Char = ChrW(AlphaCodeValue)
        Dim NumericValue As UInt64 = EncodedSerialNumber And SerialNumericValueMask

        ' As in DecodeSerialNumber, any nonzero alpha byte must be A..Z.
        If AlphaCodeValue <> 0 Then
            If AlphaCodeValue < MinSerialAlphaCodeValue OrElse MaxSerialAlphaCodeValue < AlphaCodeValue Then IsValid = False
            If NumericValue < MinSerialNumericValue Or MaxSerialNumericValue < NumericValue Then IsValid = False
        Else
            If NumericValue < MinSerialNumericOnlyValue Or MaxSerialNumericOnlyValue < NumericValue Then IsValid = False
        End If

        Return IsValid
    End Function

    Protected Shared Function DecodeSerialNumber(ByVal EncodedSerialNumber As UInt64) As String
        Dim AlphaCodeValue As Byte = (EncodedSerialNumber >> 24) And SerialAlphaCodeValueMask
        Dim HasAlphaCode As Boolean = (AlphaCodeValue = 0) <> True
        Dim AlphaCode As Char
        Dim NumericValue As UInt64 = EncodedSerialNumber And SerialNumericValueMask
        Dim SerialNumber As String

        ' A nonzero alpha byte selects the letter form. An alpha byte outside A-Z, or a number
        ' outside its form's range, throws.
        If HasAlphaCode Then
            If AlphaCodeValue < MinSerialAlphaCodeValue Or MaxSerialAlphaCodeValue < AlphaCodeValue Then Throw New EPCFieldInvalidException(EncodingScheme, NameOf(serialNumber).RemoveQuotes, EncodedSerialNumber, "invalid Alphacode")
            AlphaCode = ChrW(AlphaCodeValue)
            If NumericValue < MinSerialNumericValue Or MaxSerialNumericValue < NumericValue Then Throw New EPCFieldInvalidException(EncodingScheme, NameOf(serialNumber).RemoveQuotes, EncodedSerialNumber, "invalid Numeric")
            ' The letter form is the letter followed by the number in SerialNumericFormat. The
            ' numeric-only form uses plain ToString, so 1234567 becomes "1234567".
            SerialNumber = String.Concat(AlphaCode, NumericValue.ToString(SerialNumericFormat))
        Else
            If NumericValue < MinSerialNumericOnlyValue Or MaxSerialNumericOnlyValue < NumericValue Then Throw New EPCFieldInvalidException(EncodingScheme, NameOf(serialNumber).RemoveQuotes, EncodedSerialNumber, "invalid Numeric")
            SerialNumber = NumericValue.ToString
        End If

        Return SerialNumber
    End Function

#End Region

#End Region

#Region " Enumerations "

    ''' <summary>
    ''' Stored in the low three AFI bits. Values 3-7 pass ValidateFilterValue but are refused by the
    ''' PC constructor and IsValidGen2PC.
    ''' </summary>
    Enum FilterValues As Byte '3 bits
        SingleItem = 0
        Grouping = 1
        Pallet = 2

        _Reserved_3 = 3
        _Reserved_4 = 4
        _Reserved_5 = 5
        _Reserved_6 = 6
        _Reserved_7 = 7
    End Enum 'BRIREZO filter types

#End Region

    Public Const NumBits As Integer = 96
    Public Const EncodingScheme As String = "BRIREZO-96"
    Public Const UriTagType As String = EncodingScheme 'default tag type
    Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:" & EncodingScheme & ":"
    Private Const FilterValuePattern As String = "[0-3]"
    ''' <summary>
    ''' The year alternatives cover 2014 to 2127, the same span as MinMfrDate to MaxMfrDate. Month
    ''' and day may have one or two digits, and day limits ignore month length.
    ''' </summary>
    Private Const MfrDatePattern As String = "(201[4-9]|20[2-9][0-9]|21[0-1][0-9]|212[0-7])-(0?[1-9]|1[0-2])-(0?[1-9]|[1-2][0-9]|3[0-1])"
    ''' <summary>
    ''' Matches seven digits without a leading 0, or an upper-case letter and six digits that are
    ''' not all zero. These are the same sets EncodeSerialNumber accepts.
    ''' </summary>
    Private Const SerialNumberPattern As String = "([1-9][0-9]{6}|[A-Z](00000[1-9]|0000[1-9][0-9]|000[1-9][0-9]{2}|00[1-9][0-9]{3}|0[1-9][0-9]{4}|[1-9][0-9]{5}))"
    Public Const UriRegexPatternTagBody As String = FilterValuePattern & "\." & MfrDatePattern & "\." & SerialNumberPattern
    Public Const UriRegexPatternTag As String = "^(?i)" & UriRegexPatternPrefix & "(?-i)" & UriRegexPatternTagBody & "$"
    ''' <summary>
    ''' This is the short form without the URN prefix, anchored the same way. ParseTagEncodingURI
    ''' expands it before applying the full pattern.
    ''' </summary>
    Public Const UriRegexPatternTagShort As String = "^(?i)" & EncodingScheme & ":(?-i)" & UriRegexPatternTagBody & "$"

    Public Const MinFilterValue As Byte = 0
    Public Const MaxFilterValue As Byte = 7
    Public Const MinSerialNumberRefLength As Integer = 7
    Public Const MaxSerialNumberRefLength As Integer = 7
    Public Const MinSerialAlphaCodeValue As Integer = 65
    Public Const MaxSerialAlphaCodeValue As Integer = 90
    Public Const MinSerialNumericValue As UInt32 = 1
    Public Const MaxSerialNumericValue As UInt32 = 999999
    Public Const MinSerialNumericOnlyValue As UInt32 = 1000000
    Public Const MaxSerialNumericOnlyValue As UInt32 = 9999999
    Public Const MfrDateFormat As String = "yyyy-MM-dd"
    Public Const MinMfrDate As Date = #1/1/2014#
    Public Const MaxMfrDate As Date = #12/31/2127#

End Class
