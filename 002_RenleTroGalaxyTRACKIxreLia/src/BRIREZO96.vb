' Encodes and decodes a 96-bit tag. The filter value lives in the AFI bits of the Gen-2 protocol
' control word. The EPC bits hold a manufacture date, stored as a year offset above a day of year,
' and a serial that is either a letter plus six digits or seven digits. Field properties move
' their bit ranges through the base GetEPCField and SetEPCField with this class's shared encode
' and decode functions as delegates, so writes are range-checked and reads decode the stored bits.
' Tags come from the constructors, from tag-URI parsing, or from hex and word conversion through
' EPCEncodingFactory.
Imports System.Text.RegularExpressions

Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Utility
Imports RenleTro.GalaxyTRACK.IxreLia.MelleLio

' 96-bit BRIREZO encoding
<CLSCompliant(False)> _
Public Class BRIREZO96 : Inherits MelleLioTag : Implements IComparable(Of BRIREZO96), IEquatable(Of BRIREZO96)

#Region " Constants "
    ''' <summary>
    ''' Bit length of the EPC; it fixes the word count written into the protocol control word and
    ''' the size handed to the base tag.
    ''' </summary>
    Public Const NumBits As Integer = 96

    ''' <summary>
    ''' Gen-2 PC Filter field defs
    ''' </summary>
    Public Enum FilterValues As Byte
        ''' <summary>
        ''' Only SingleItem, Grouping and Pallet (0 to 2) pass the protected constructor and
        ''' IsValidGen2PC; 3 to 7 fit the range ValidateFilterValue allows but are refused when read
        ''' from a tag's protocol control.
        ''' </summary>
        SingleItem = 0
        Grouping = 1
        Pallet = 2
        Taggant = SingleItem    ' a spa's own tag, written by Initialize Spa Tag
        _Reserved_3 = 3
        _Reserved_4 = 4
        _Reserved_5 = 5
        _Reserved_6 = 6
        _Reserved_7 = 7
    End Enum   ' FilterValues
    ''' <summary>
    ''' Bounds used by ValidateFilterValue; they span the whole 0-to-7 enum, wider than the 0 to 2
    ''' that the tag-reading paths accept.
    ''' </summary>
    Public Const MinFilterValue As Byte = &H0
    Public Const MaxFilterValue As Byte = &H7

    ' mfr date not here--must compute min/max value (range valid 1/1/2014-12/31/2127)
    Public Const MinSerialNumberRefLength As Integer = 7
    ''' <summary>
    ''' Serial text must be exactly seven characters: a letter followed by six digits, or seven
    ''' digits.
    ''' </summary>
    Public Const MaxSerialNumberRefLength As Integer = 7
    ''' <summary>
    ''' Alpha codes are bounded by character code to uppercase A to Z, so a lowercase letter is
    ''' rejected even though Char.IsLetter accepts it.
    ''' </summary>
    Public Const MinSerialAlphaCodeValue As Integer = Asc("A"c)
    Public Const MaxSerialAlphaCodeValue As Integer = Asc("Z"c)
    Public Const MinSerialNumericValue As UInteger = &H1UI      ' for numeric only or separated
    Public Const MaxSerialNumericValue As UInteger = &HF423FUI   ' 999999UI
    ' for numeric only encoding because full 7 digit numeric is too big to fit
    Public Const MinSerialNumericOnlyValue As UInteger = &HF4240UI   ' minimum 7-digit value
    Public Const MaxSerialNumericOnlyValue As UInteger = &H98967FUI   ' 9999999UI

    ''' <summary>
    ''' The scheme name doubles as the URI tag type and as the lead of the short URI form.
    ''' </summary>
    Public Const EncodingScheme As String = "BRIREZO-96"
    Public Const UriTagType As String = "BRIREZO-96"
    Public Const UriRegexPatternPrefix As String = UriMelleLioTagTypePrefix + EncodingScheme + ":"
    Private Const FilterValueRegex As String = "[0-3]"
    ''' <summary>
    ''' Bounds the year to 2014 through 2127 and month and day to 1-12 and 1-31 with an optional
    ''' leading zero, but not days per month, so 2015-02-30 matches here and fails only when
    ''' DateTime.ParseExact runs in the constructor.
    ''' </summary>
    Private Const MfrDateRegex As String = "(201[4-9]|20[2-9][0-9]|21[0-1][0-9]|212[0-7])-(0?[1-9]|1[0-2])-(0?[1-9]|[1-2][0-9]|3[0-1])"
    ''' <summary>
    ''' Seven digits not starting with 0, or an uppercase letter and six digits that are not all
    ''' zero; 1234567 and A000123 match, 0123456 and A000000 do not.
    ''' </summary>
    Private Const SerialNumberRegex As String = "([1-9][0-9]{6}|[A-Z](00000[1-9]|0000[1-9][0-9]|000[1-9][0-9]{2}|00[1-9][0-9]{3}|0[1-9][0-9]{4}|[1-9][0-9]{5}))"
    Public Const UriRegexPatternTagBody As String = _
                BRIREZO96.FilterValueRegex + "\." + _
                BRIREZO96.MfrDateRegex + "\." + _
                BRIREZO96.SerialNumberRegex
    ''' <summary>
    ''' (?i) makes only the scheme prefix case-insensitive and (?-i) restores case-sensitive
    ''' matching for the body, so the serial letter must be uppercase; the anchors force a
    ''' whole-string match.
    ''' </summary>
    Public Const UriRegexPatternTag As String = _
                "^(?i)" + _
                UriRegexPatternPrefix + _
                "(?-i)" + _
                UriRegexPatternTagBody + _
                "$"
    ''' <summary>
    ''' Same body without scheme and NID, as in BRIREZO-96:1.2016-02-29.A000123; ParseTagEncodingURI
    ''' prepends the missing prefix before matching the full pattern.
    ''' </summary>
    Public Const UriRegexPatternTagShort As String = _
        "^(?i)" + _
        EncodingScheme + ":" + _
        "(?-i)" + _
        UriRegexPatternTagBody + _
        "$"
#End Region  ' Constants

#Region " Constructors "
    ''' <summary>
    ''' Copies through the protected constructor, so the source tag's protocol control is checked
    ''' again before its EPC words are stored.
    ''' </summary>
    Public Sub New(ByVal BRIREZOTag As BRIREZO96)
        Me.New(BRIREZOTag.ProtocolControl, BRIREZOTag.GetEPCData)
    End Sub


    Public Sub New(ByVal FilterValue As BRIREZO96.FilterValues, ByVal MfrDate As DateTime, ByVal SerialNumber As String)
        ' The base starts with the filter's AFI; the setters below then encode each field, and an
        ' out-of-range value throws from its setter, failing the whole constructor.
        MyBase.New(NumBits, BRIREZO96.FilterValueToAFI(FilterValue))
        ' Setting FilterValue rewrites the entire protocol control word through
        ' FilterValueToGen2PC.
        Me.FilterValue = FilterValue
        Me.MfrDate = MfrDate
        Me.SerialNumber = SerialNumber
    End Sub


    ''' <summary>
    ''' Takes the date as URI text such as 2016-2-9 or 2016-02-09; a malformed date raises
    ''' EPCFieldInvalidException.
    ''' </summary>
    Public Sub New(ByVal FilterValue As BRIREZO96.FilterValues, ByVal MfrDateString As String, ByVal SerialNumber As String)
        MyBase.New(NumBits, BRIREZO96.FilterValueToAFI(FilterValue))

        Try
            Me.FilterValue = FilterValue

            ' say they include a date but it is not valid, fine, but if invalid format, then exception
            Dim md As DateTime = Nothing
            Try
                ' Parsing uses the yyyy-M-d layout, which takes a month and day of one or two
                ' digits as MfrDateRegex does; dates that are well formed but out of range are
                ' rejected later by EncodeMfrDate through the MfrDate setter.
                md = DateTime.ParseExact(MfrDateString, "yyyy-M-d", Nothing, Globalization.DateTimeStyles.None)
            Catch ex As Exception
                Throw New EPCFieldInvalidException(EncodingScheme, MfrDateComponentName, MfrDateString)
            End Try
            Me.MfrDate = md

            ' The serial is set last, so a bad date is reported before a bad serial.
            Me.SerialNumber = SerialNumber

        Catch ex As Exception
            Throw ex
        End Try
    End Sub


    ''' <summary>
    ''' Builds a tag from words read off a tag; the AFI, with the AFI_LOCKED_PRIVACY_ON bits flipped
    ''' by Xor, must give SingleItem, Grouping or Pallet, otherwise ArgumentException is thrown
    ''' before anything is stored.
    ''' </summary>
    Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
        Dim afiValue As Byte = Functions.GetAFIFromPC(Gen2PC)
        Select Case afiValue Xor AFI_LOCKED_PRIVACY_ON
            Case FilterValues.SingleItem, FilterValues.Grouping, FilterValues.Pallet
                ' OK
            Case Else
                ' Argument {1} is the AFI and {0} the whole protocol control word.
                Dim sReason As String = String.Format("Invalid Gen-2 PC (AFI: {1}) for {0}", Gen2PC, afiValue)
                Throw New ArgumentException(sReason, TagEncodingComponentName)
        End Select
        InitMelleLioTag(NumBits, Gen2PC, EPCData)
    End Sub
#End Region  ' Constructors

#Region " Properties "
    Public Property FilterValue() As BRIREZO96.FilterValues
        Get
            ' The filter comes from the low four bits of the AFI and is validated on each read, so
            ' a stored AFI whose low bits exceed 7 makes this getter throw
            ' EPCFieldOutOfRangeException.
            Dim fv As BRIREZO96.FilterValues = AFIToFilterValue(Me.AFI)
            ValidateFilterValue(fv)

            Return fv
        End Get
        Set(ByVal Value As BRIREZO96.FilterValues)
            ValidateFilterValue(Value)
            ' The word is rebuilt whole from the 96-bit word count, the toggle bit and the new
            ' AFI, replacing all earlier PC bits.
            MyBase.mProtocolControl = FilterValueToGen2PC(Value)
        End Set
    End Property

    Public Property Reserved_1() As Byte
        Get
            ' Reads the reserved bits by start bit and width, range-checked against
            ' MinReservedValue and MaxReservedValue.
            Return CByte(MyBase.GetEPCField(ReservedComponentName, ReservedStartBit, ReservedStopBit - ReservedStartBit, MinReservedValue, MaxReservedValue))
        End Get
        Set(ByVal Value As Byte)
            MyBase.SetEPCField(ReservedComponentName, ReservedStartBit, ReservedStopBit - ReservedStartBit, MinReservedValue, MaxReservedValue, Value)
        End Set
    End Property
#End Region  ' Properties

#Region " Properties: Mfr Date "
    ' mfr Date
    Public Const MinMfrDate As DateTime = #1/1/2014#
    ''' <summary>
    ''' Inclusive bounds checked by EncodeMfrDate; decoding relies instead on the year bits and the
    ''' day-of-year check.
    ''' </summary>
    Public Const MaxMfrDate As DateTime = #12/31/2127#
    ''' <summary>
    ''' Used for display and URI output; input parsing with yyyy-M-d also accepts these two-digit
    ''' months and days, so the output reads back.
    ''' </summary>
    Public Const MfrDateFormat As String = "yyyy-MM-dd"

    Public Property MfrDate() As DateTime
        Get
            ' Reads the raw date bits and converts them with DecodeMfrDate, which throws on a day
            ' of year outside that year.
            Return MyBase.GetEPCField(MfrDateComponentName, MfrDateStartBit, MfrDateStopBit - MfrDateStartBit, New EPCEncoding.DateDecoderDelegate(AddressOf DecodeMfrDate))
        End Get
        Set(ByVal Value As DateTime)
            ' EncodeMfrDate range-checks and packs the date before SetEPCField stores it.
            MyBase.SetEPCField(MfrDateComponentName, MfrDateStartBit, MfrDateStopBit - MfrDateStartBit, New EPCEncoding.DateEncoderDelegate(AddressOf EncodeMfrDate), Value)
        End Set
    End Property

    Public ReadOnly Property YearValue() As Byte
        Get
            ' Offset of the decoded year from MinMfrYear.
            Return CByte(Me.MfrDate.Year - MinMfrYear)
        End Get
    End Property

    Public ReadOnly Property DayOfYear() As UInt16
        Get
            ' Day of year from 1 to 366, the same value EncodeMfrDate stores.
            Return CUShort(Me.MfrDate.DayOfYear)
        End Get
    End Property
#End Region  ' Properties: Mfr Date

#Region " Properties: Serial Number "
    Public Property SerialNumber() As String
        Get
            ' The text is rebuilt from the stored bits, so A000123 reads back with its zero
            ' padding intact.
            Return MyBase.GetEPCField(SerialNumberComponentName, SerialNumberStartBit, SerialNumberStopBit - SerialNumberStartBit, New EPCEncoding.NumericDecoderDelegate(AddressOf DecodeSerialNumber))
        End Get
        Set(ByVal Value As String)
            ' EncodeSerialNumber checks length, letter and numeric range and throws before
            ' anything is written.
            MyBase.SetEPCField(SerialNumberComponentName, SerialNumberStartBit, SerialNumberStopBit - SerialNumberStartBit, New EPCEncoding.NumericEncoderDelegate(AddressOf EncodeSerialNumber), Value)
        End Set
    End Property

    Public ReadOnly Property SerialAlphaCode() As Char
        Get
            ' Looks at the first character of the decoded serial; a numeric-only serial starts
            ' with a digit, so Char.MinValue is returned for it.
            Dim c As Char = Me.SerialNumber.Chars(0)
            If Char.IsLetter(c) Then
                Return c
            End If
            Return Char.MinValue
        End Get
    End Property

    Public ReadOnly Property SerialAlphaCodeValue() As Byte
        Get
            ' Reads the alpha-code bits directly, range-checked to the codes of A through Z.
            Return CByte(MyBase.GetEPCField(SerialAlphaCodeComponentName, SerialAlphaCodeStartBit, SerialAlphaCodeStopBit - SerialAlphaCodeStartBit, MinSerialAlphaCodeValue, MaxSerialAlphaCodeValue))
        End Get
    End Property

    Public ReadOnly Property SerialNumericValue() As UInt32
        Get
            ' Reads only the numeric bits with a range from 1 up to the numeric-only maximum, so
            ' both serial forms pass.
            Return CUInt(MyBase.GetEPCField(SerialNumericComponentName, SerialNumericStartBit, SerialNumericStopBit - SerialNumericStartBit, MinSerialNumericValue, MaxSerialNumericOnlyValue))
        End Get
    End Property
#End Region  ' Properties: Serial Number

#Region " Properties: Convenience "
    Public ReadOnly Property UniqueId() As UInt64
        Get
            ' Raw bits of the unique-id range as one number, with no decoding or range check.
            Return MyBase.GetEPCField(UniqueIdComponentName, UniqueIdStartBit, UniqueIdStopBit - UniqueIdStartBit)
        End Get
    End Property

    Public ReadOnly Property UniqueData() As String
        Get
            ' Invariant culture keeps the date in yyyy-MM-dd digits whatever the current culture;
            ' 2016-02-29 with serial A000123 gives 2016-02-29.A000123.
            Return String.Format("{0}.{1}", Me.MfrDate.ToString(MfrDateFormat, Globalization.CultureInfo.InvariantCulture), Me.SerialNumber)
        End Get
    End Property
#End Region  ' Properties: Convenience

#Region " Methods "
    ''' <summary>
    ''' With filter Grouping the example above becomes 1.2016-02-29.A000123, which
    ''' ParseTagEncodingURI accepts in short form after the scheme prefix.
    ''' </summary>
    Public Overrides Function GetEncodingString() As String
        ' The tag URI body: filter digit, date and serial, as UriRegexPatternTagBody reads them.
        Return String.Format("{0}.{1}", CByte(Me.FilterValue), Me.UniqueData)
    End Function

    ''' <summary>
    ''' Display form leaves out the filter and shows only date and serial.
    ''' </summary>
    Public Function GetDisplayString() As String
        Return Me.UniqueData
    End Function

    Public Overloads Function CompareTo(ByVal obj As Object) As Integer
        ' An argument that is not a MelleLioTag becomes Nothing through TryCast and is passed to
        ' EPCMemory.Compare as such.
        Return BRIREZO96.Compare(Me, TryCast(obj, MelleLioTag))
    End Function

    Public Overloads Function CompareTo(ByVal other As BRIREZO96) As Integer _
    Implements IComparable(Of BRIREZO96).CompareTo
        Return BRIREZO96.Compare(Me, other)
    End Function

    Public Overloads Function Equals(ByVal other As BRIREZO96) As Boolean _
    Implements IEquatable(Of BRIREZO96).Equals
        ' Equality is defined by EPCMemory.Compare returning 0, not by comparing decoded fields.
        Return (BRIREZO96.Compare(Me, other) = 0)
    End Function

    ''' <summary>
    ''' Shadows the inherited Compare so both CompareTo overloads and Equals go to
    ''' EPCMemory.Compare.
    ''' </summary>
    Public Shared Shadows Function Compare(ByVal v1 As MelleLioTag, ByVal v2 As MelleLioTag) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function

    ''' <summary>
    ''' Checks in order the encoding bits, the date bits and the serial bits, each step running only
    ''' if the earlier ones passed; it reads raw bits rather than the decoding getters, so a bad
    ''' date or serial shows up as False instead of a decoder exception.
    ''' </summary>
    Public Overloads Function IsValid() As Boolean
        Dim IsOk As Boolean = True

        ' 1. validate fields
        ' 2. validate fields together (if applicable)
        ' Test EPC binary value
        IsOk = MyBase.IsEPCFieldInRange(TagEncodingComponentName, EncodingStartBit, EncodingStopBit - EncodingStartBit, MinEncodingValue, MaxEncodingValue)

        ' Test binary field values
        If IsOk Then
            ' validate other fields (range test)
            IsOk = IsMfrDateValid(CUShort(MyBase.GetEPCField(MfrDateComponentName, MfrDateStartBit, MfrDateStopBit - MfrDateStartBit)))
        End If

        If IsOk Then
            ' IsSerialNumberValid picks the letter or numeric-only range from the alpha byte.
            IsOk = IsSerialNumberValid(MyBase.GetEPCField(SerialNumberComponentName, SerialNumberStartBit, SerialNumberStopBit - SerialNumberStartBit))
        End If
        Return IsOk
    End Function
#End Region ' Methods

#Region " Shared Methods: TryConvertTagData "
    ''' <summary>
    ''' Expects the protocol control word first, then exactly Num16bitWords EPC words; null or any
    ''' other length yields Nothing rather than an exception.
    ''' </summary>
    Public Shared Function TryConvertTagDataToBRIREZO96(ByVal Data() As UInt16) As BRIREZO96
        If (Data Is Nothing) Then Return Nothing
        If (Data.Length <> BRIREZO96.Num16bitWords + 1) Then Return Nothing

        Dim Gen2PC As UInt16 = Data(0)
        ' Copies the EPC words that follow the PC word at index 0.
        Dim EPCData() As UInt16 = ArrayEx.GetSubset(Of UInt16)(Data, 1, BRIREZO96.Num16bitWords)


        Return BRIREZO96.TryConvertTagDataToBRIREZO96(Gen2PC, EPCData)
    End Function

    Public Shared Function TryConvertTagDataToBRIREZO96(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As BRIREZO96
        ' test usual input criteria
        If EPCData Is Nothing Then Return Nothing
        If EPCData.Length <> BRIREZO96.Num16bitWords Then Return Nothing

        ' The factory may recognize the words as another encoding; TryCast then gives Nothing, as
        ' does a failed parse.
        Return TryCast(BRIREZO96.TryConvertTagDataToEPCEncoding(Gen2PC, EPCData), BRIREZO96)
    End Function
#End Region  ' Shared Methods: TryConvertTagData

#Region " Shared Methods: TryConvertTagHex "
    Public Shared Function TryConvertTagHexToBRIREZO96(ByVal HexString As String) As BRIREZO96
        If String.IsNullOrEmpty(HexString) Then Return Nothing
        ' Null or empty hex returns Nothing without calling the factory, and a result of another
        ' encoding is dropped by TryCast.
        Return TryCast(BRIREZO96.TryConvertTagHexToEPCEncoding(HexString), BRIREZO96)
    End Function
#End Region  ' Shared Methods: TryConvertTagHex

#Region " Shared Methods: TryConvertRawURI "
    Public Shared Function TryConvertRawURItoBRIREZO96(ByVal RawURI As String) As BRIREZO96
        If String.IsNullOrEmpty(RawURI) Then Return Nothing
        ' As with hex, only a result of this type is returned; any other encoding gives Nothing.
        Return TryCast(BRIREZO96.TryConvertRawURIToEPCEncoding(RawURI), BRIREZO96)
    End Function
#End Region  ' Shared Methods: TryConvertRawURI


#Region " Shared Methods: minimal tryConvert to EPCEncoding Overrides "
    ''' <summary>
    ''' Lets EPCEncodingFactory choose the encoding from the hex text and turns any exception into
    ''' Nothing.
    ''' </summary>
    Public Shared Shadows Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
        Try
            Dim tryResult As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseHex(TagHex, tryResult)
            Return tryResult
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Shared Shadows Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCEncoding
        Try
            ' Builds the factory's hex form: four hex digits of PC, a dot, then each EPC word as
            ' four hex digits with no separator, so PC 1234 hex with words 0001 and 00FF gives
            ' 1234.000100FF.
            Dim tagHex As String = Gen2PC.ToString("X4") + "." + ArrayEx.AsString(Of UInt16)(EPCData, "X4", "")
            Dim tryResult As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseHex(tagHex, tryResult)
            Return tryResult
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Lets EPCEncodingFactory choose the encoding from the raw URI and turns any exception into
    ''' Nothing.
    ''' </summary>
    Public Shared Shadows Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
        Try
            Dim rawresult As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseRawUri(RawURI, rawresult)
            Return rawresult
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
#End Region  ' Shared Methods: minimal tryConvert to EPCEncoding Overrides

#Region " Shared Methods: Parse Tag URI-encoding "
    ''' <preconditions>None</preconditions>
    ''' <postconditions>test postcondition externally with IsValid method</postconditions>
    Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As BRIREZO96
        ' add UriScheme and NID if needed
        If Regex.IsMatch(Uri, UriRegexPatternTagShort) Then
            ' Prepending scheme, NID and delimiter gives short and full forms the same layout for
            ' the full pattern and the split below.
            Uri = UriScheme + UriNid + TagEncodingDelim + Uri
        End If

        ' A string that fails the full pattern throws EPCUriInvalidException rather than returning
        ' Nothing.
        Dim m As Match = Regex.Match(Uri, UriRegexPatternTag)
        If m.Success Then
            ' assume Uri is correct encoding for BRIREZO96
            Dim UriParts() As String = Uri.Split(TagEncodingDelim)
            ' The filter.date.serial body is taken as part 4 of the TagEncodingDelim split and
            ' then split into its three fields.
            Dim EncodingFields() As String = UriParts(4).Split(EncodingDelim)
            ' .split() returns the substrings in the order in the string
            Dim ftr As BRIREZO96.FilterValues = CType(EncodingFields(0), BRIREZO96.FilterValues)
            ' The date text keeps its one- or two-digit month and day; the string constructor
            ' parses it.
            Dim md As String = EncodingFields(1)
            Dim sn As String = EncodingFields(2)

            Try
                ' Field errors from the constructor reach the caller, so matching the pattern
                ' alone does not make the parse succeed.
                Return New BRIREZO96(ftr, md, sn)
            Catch ex As Exception
                Throw ex
            End Try

        Else
            Throw New EPCUriInvalidException(EncodingScheme, Uri)
        End If
    End Function
#End Region  ' Shared Methods: Parse Tag URI-encoding

#Region " Shared Methods: Try Parse Tag URI-encoding "
    ''' <summary>
    ''' Any failure, pattern or field, returns False with Tag set to Nothing instead of throwing.
    ''' </summary>
    Public Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As BRIREZO96) As Boolean
        Try
            Tag = BRIREZO96.ParseTagEncodingURI(Str)
            Return True
        Catch ex As Exception
            Tag = Nothing
            Return False
        End Try
    End Function
#End Region   ' Shared Methods: Try Parse Tag URI-encoding

#Region " Conversion Methods: Convert ProtocolControl to Attributes "
    ' AFI is not referenced in derived classes. Added direct conversions for AFI easier use as Gen2PC
    Public Shared Function FilterValueToAFI(ByVal FilterValue As BRIREZO96.FilterValues) As Byte
        ' The filter takes the low bits and AFI_LOCKED_PRIVACY_ON supplies the rest, which is why
        ' AFIToFilterValue recovers the filter by masking the low four bits.
        Return AFI_LOCKED_PRIVACY_ON Or CByte(FilterValue)
    End Function

    Public Shared Function AFIToFilterValue(ByVal AFI As Byte) As BRIREZO96.FilterValues
        ' return LSB-4 of AFI
        Return CType((AFI And &HF), BRIREZO96.FilterValues)
    End Function

    ''' <summary>
    ''' Builds a full protocol control word: the word count for NumBits, the toggle bit set, and the
    ''' filter's AFI.
    ''' </summary>
    Public Shared Function FilterValueToGen2PC(ByVal FilterValue As BRIREZO96.FilterValues) As UInt16
        Dim NumWords As Integer = Functions.WordsForNumBits(NumBits)
        Return Functions.EncodeProtocolControl(NumWords, True, FilterValueToAFI(FilterValue))
    End Function

    ' no validation test necessary, cast separately
    Public Shared Function Gen2PCToFilterValue(ByVal Gen2PC As UInt16) As BRIREZO96.FilterValues
        ' No check is made, so the result may lie outside the named filter values and must be
        ' validated by the caller.
        Return AFIToFilterValue(Functions.GetAFIFromPC(Gen2PC))
    End Function

    ' test NSI as 96-bit and AFI is a valid (the comparison)
    Public Shared Function IsValidGen2PC(ByVal Gen2PC As UInt16) As Boolean
        ' A PC passes only if its word count matches 96 bits, its NSI toggle bit is set, and its
        ' AFI survives the filter round trip.
        Dim NWords As Integer = Functions.GetNumWordsFromPC(Gen2PC)
        If NWords <> Functions.WordsForNumBits(NumBits) Then Return False
        If Not Functions.GetNSIToggleBitFromPC(Gen2PC) Then Return False

        Dim AFI As Byte = Functions.GetAFIFromPC(Gen2PC)
        Try
            Dim FilterValue As BRIREZO96.FilterValues = BRIREZO96.AFIToFilterValue(AFI)
            ' The AFI must equal what FilterValueToAFI builds from the AFI's own low four bits,
            ' and those bits must not exceed Pallet.
            If FilterValueToAFI(FilterValue) <> AFI OrElse FilterValue > FilterValues.Pallet Then Return False
        Catch ex As Exception
            Return False
        End Try

        Return True
    End Function
#End Region  ' Conversion Methods: Convert ProtocolControl to Attributes

#Region " Constants for EPC fields and validation--compute masks and shifts from these "
#Region " EncodingScheme overrides "
    ' type/claimant not assigned, no type constant
    ' depends on component class. Can't seem to make this protected Const, so make it readonly
    Protected Overrides ReadOnly Property _EncodingScheme() As String
        Get
            ' Supplies the scheme constants to the base class through these overrides.
            Return EncodingScheme
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriTagType() As String
        Get
            Return UriTagType
        End Get
    End Property
#End Region  ' EncodingScheme overrides


#Region " Filter Value components ======================================================"
    Protected Shared Sub ValidateFilterValue(ByVal FilterValue As BRIREZO96.FilterValues)
        ' Throws for any filter outside 0 to 7; the setter calls this before rewriting the PC and
        ' the getter after decoding.
        If FilterValue < MinFilterValue Or MaxFilterValue < FilterValue Then
            Throw New EPCFieldOutOfRangeException(BRIREZO96.EncodingScheme, BRIREZO96.FilterValueComponentName, FilterValue, MinFilterValue, MaxFilterValue)
        End If
    End Sub
#End Region  ' Filter Value components 


#Region " Mfr Date components ======================================================"
    ''' <summary>
    ''' For 2016-02-29 the day part is 60 and the year part is 2016 minus MinMfrYear, shifted above
    ''' it.
    ''' </summary>
    Protected Shared Function EncodeMfrDate(ByVal MfrDate As DateTime) As UInt16
        ' date value validation: boundary conditions
        If MfrDate < BRIREZO96.MinMfrDate OrElse BRIREZO96.MaxMfrDate < MfrDate Then
            Throw New EPCFieldOutOfRangeException(BRIREZO96.EncodingScheme, BRIREZO96.MfrDateComponentName, MfrDate, MinMfrDate, MaxMfrDate)
        End If

        Dim year As Integer = MfrDate.Year
        Dim dayOfYear As Integer = MfrDate.DayOfYear

        ' Subtraction binds tighter than the shift and the shift tighter than Or, so this is
        ' ((year - MinMfrYear) << MfrDate_YearShift) Or dayOfYear.
        Return year - MinMfrYear << MfrDate_YearShift Or dayOfYear
    End Function

    ''' <summary>
    ''' Same extraction and day check as DecodeMfrDate, but a bad day of year gives False instead of
    ''' an exception, which IsValid relies on.
    ''' </summary>
    Protected Shared Function IsMfrDateValid(ByVal EncodedMfrDate As UInt16) As Boolean
        Dim Ok As Boolean = True

        Dim year As Integer
        Dim dayOfYear As Integer

        ' The year bits are masked, then shifted down to an offset added to MinMfrYear.
        Dim yearOffset As UInt16 = (EncodedMfrDate And MfrDate_YearMask) >> MfrDate_YearShift
        year = MinMfrYear + yearOffset

        dayOfYear = CInt(EncodedMfrDate And MfrDate_DayMask)
        ' Day 0 fails; a year has 366 days only when it is a leap year, so day 366 passes for
        ' 2016 and fails for 2015.
        If dayOfYear < 1 OrElse dayOfYear > CInt(IIf(DateTime.IsLeapYear(year), 366, 365)) Then
            Ok = False
        End If

        Return Ok
    End Function

    ''' <remarks>Need a separate method so compiler can create delegate for it</remarks>
    Protected Shared Function DecodeMfrDate(ByVal EncodedMfrDate As UInt16) As DateTime
        ' Reverses EncodeMfrDate by splitting the stored value with MfrDate_YearMask and
        ' MfrDate_DayMask.
        Dim yearOffset As UInt16 = (EncodedMfrDate And MfrDate_YearMask) >> MfrDate_YearShift
        Dim year As Integer = MinMfrYear + yearOffset

        Dim dayOfYear As Integer = CInt(EncodedMfrDate And MfrDate_DayMask)
        If dayOfYear < 1 OrElse dayOfYear > CInt(IIf(DateTime.IsLeapYear(year), 366, 365)) Then
            Throw New EPCFieldInvalidException(BRIREZO96.EncodingScheme, BRIREZO96.MfrDateComponentName, EncodedMfrDate, "Invalid julian date")
        End If

        ' Adding dayOfYear - 1 days to January 1 gives the date; day 60 of 2016 is February 29,
        ' day 60 of 2015 is March 1.
        Dim firstOfYear As New DateTime(year, 1, 1)    ' add the day of year to January 1
        With firstOfYear
            Return .AddDays(dayOfYear - 1)
        End With
    End Function
#End Region  ' Mfr Date components


#Region " Serial Number components =================================================="
    ''' <summary>
    ''' Returns the alpha byte shifted above the numeric bits, Or-ed with the number: A000123 gives
    ''' 65 shifted left by SerialNumericOnlyValueNumBits Or 123, while 1234567 stays 1234567 because
    ''' its alpha byte is 0.
    ''' </summary>
    Protected Shared Function EncodeSerialNumber(ByVal SerialNumber As String) As UInt64
        ' Length is checked before Chars(0) is read, so an empty string gets the too-short error
        ' rather than an index error.
        If SerialNumber.Length < MinSerialNumberRefLength Then
            Throw New EPCFieldInvalidException(BRIREZO96.EncodingScheme, BRIREZO96.SerialNumberComponentName, SerialNumber, "too short")
        End If
        If SerialNumber.Length > MaxSerialNumberRefLength Then
            Throw New EPCFieldInvalidException(BRIREZO96.EncodingScheme, BRIREZO96.SerialNumberComponentName, SerialNumber, "too long")
        End If
        Dim ch As Char = SerialNumber.Chars(0)
        Dim ich As Byte = CByte(AscW(ch))

        Dim index As Integer = 0
        ' A leading letter selects the six-digit form and parsing starts after it; anything else
        ' is left to UInt64.Parse from index 0.
        If Char.IsLetter(ch) Then
            If ich < MinSerialAlphaCodeValue OrElse MaxSerialAlphaCodeValue < ich Then
                Throw New EPCFieldInvalidException(BRIREZO96.EncodingScheme, BRIREZO96.SerialNumberComponentName, SerialNumber, "invalid serial alphacode")
            End If
            index = 1
        Else

            index = 0
            ' A numeric-only serial stores 0 in the alpha-code bits.
            ich = 0
        End If
        Dim num As UInt64
        Dim parseSuccess As Boolean = False
        Try
            ' Any parse failure is caught and reported below as EPCFieldInvalidException.
            num = UInt64.Parse(SerialNumber.Substring(index)) ' can't use CULng--unsafe at runtime
            parseSuccess = True
        Catch ex As Exception
            parseSuccess = False
        End Try
        If Not parseSuccess Then
            Throw New EPCFieldInvalidException(BRIREZO96.EncodingScheme, BRIREZO96.SerialNumberComponentName, SerialNumber, "invalid serial numeric")
        End If
        ' The range depends on the form: 1 to 999999 after a letter, 1000000 to 9999999 for seven
        ' digits, so 0123456 parses to 123456 and is rejected.
        If index = 1 Then
            If num < MinSerialNumericValue OrElse MaxSerialNumericValue < num Then
                Throw New EPCFieldOutOfRangeException(BRIREZO96.EncodingScheme, BRIREZO96.SerialNumberComponentName, SerialNumber, MinSerialNumericValue, MaxSerialNumericValue)
            End If
        Else
            If num < MinSerialNumericOnlyValue OrElse MaxSerialNumericOnlyValue < num Then
                Throw New EPCFieldOutOfRangeException(BRIREZO96.EncodingScheme, BRIREZO96.SerialNumberComponentName, SerialNumber, MinSerialNumericOnlyValue, MaxSerialNumericOnlyValue)
            End If
        End If
        Return CULng(ich) << SerialNumericOnlyValueNumBits Or num
    End Function


    ''' <summary>
    ''' Applies the encoder's two ranges to already encoded bits, chosen by whether the alpha byte
    ''' is 0, and returns False instead of throwing.
    ''' </summary>
    Protected Shared Function IsSerialNumberValid(ByVal EncodedSerialNumber As UInt64) As Boolean
        Dim Ok As Boolean = True

        ' range test
        ' serial numeric value can be 1-2 or 1-7 digits
        Dim ich As Byte = CType((EncodedSerialNumber >> BRIREZO96.SerialNumericValueNumBits) And &HFF, Byte) ' works since ULng up to 2^Num-1 Byte.MaxValue
        Dim lSerialNumeric As UInt64 = (EncodedSerialNumber And SerialNumericMask)
        ' As in DecodeSerialNumber, any nonzero alpha byte must be A..Z.
        If ich <> 0 Then

            If ich < MinSerialAlphaCodeValue Or MaxSerialAlphaCodeValue < ich Then Ok = False
            If lSerialNumeric < MinSerialNumericValue Or MaxSerialNumericValue < lSerialNumeric Then Ok = False
        Else

            ' A zero alpha byte means numeric only, so the value must be a full seven-digit
            ' number.
            If lSerialNumeric < MinSerialNumericOnlyValue Or MaxSerialNumericOnlyValue < lSerialNumeric Then Ok = False
        End If

        Return Ok
    End Function


    ''' <remarks>Needed to create delegate for DecodeSerialNumber</remarks>
    Protected Shared Function DecodeSerialNumber(ByVal EncodedSerialNumber As UInt64) As String
        ' Rebuilds the serial text: an alpha serial is padded to six digits, so stored A and 123
        ' give A000123, while a numeric-only value is written unpadded.
        Dim SerialNumber As String
        Dim ICh As Byte = CByte((EncodedSerialNumber >> BRIREZO96.SerialNumericValueNumBits) And &HFF) ' works since ULng up to 2^Num-1 Byte.MaxValue
        Dim isAlpha As Boolean = (ICh <> 0)
        Dim SerialNumeric As UInt64 = (EncodedSerialNumber And SerialNumericMask)
        If isAlpha Then
            If ICh < MinSerialAlphaCodeValue Or MaxSerialAlphaCodeValue < ICh Then
                Throw New EPCFieldInvalidException(BRIREZO96.EncodingScheme, BRIREZO96.SerialNumberComponentName, EncodedSerialNumber, "Invalid alphacode value")
            End If
            Dim chAlpha As Char = ChrW(ICh)
            If SerialNumeric < MinSerialNumericValue Or MaxSerialNumericValue < SerialNumeric Then
                Throw New EPCFieldInvalidException(BRIREZO96.EncodingScheme, BRIREZO96.SerialNumberComponentName, EncodedSerialNumber, "Invalid Serial Numeric")
            End If
            SerialNumber = chAlpha + SerialNumeric.ToString("000000")
        Else

            ' For numeric-only values this read accepts any value from MinSerialNumericValue
            ' upward, a lower bound than the seven-digit minimum IsSerialNumberValid applies.
            If SerialNumeric < MinSerialNumericValue Or MaxSerialNumericOnlyValue < SerialNumeric Then
                Throw New EPCFieldInvalidException(BRIREZO96.EncodingScheme, BRIREZO96.SerialNumberComponentName, EncodedSerialNumber, "Invalid Serial Numeric")
            End If
            SerialNumber = SerialNumeric.ToString
        End If

        Return SerialNumber
    End Function
#End Region  ' Serial Number components

#End Region  ' Constants for EPC fields and validation

End Class ' BRIREZO96
