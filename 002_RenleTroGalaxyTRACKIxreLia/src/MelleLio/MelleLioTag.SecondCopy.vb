Imports RenleTro.RFID.EPCglobal.TDS

Namespace MelleLio

    ''' <summary>
    ''' Base class for MelleLio proprietary Non-EPC tags.
    ''' </summary>
    <Diagnostics.DebuggerDisplay("{ToString(),nq}")> _
    <CLSCompliant(False)> _
    Public MustInherit Class MelleLioTag : Inherits NonEPCTag

        ''' <summary>
        '''   URI namespace id used in MelleLio tag encodings. 
        ''' </summary>
        ''' <value>
        '''   "mellelio".
        ''' </value>
        Public Const UrnMelleLioNamespaceId As String = "mellelio"

        ''' <summary>
        '''   URI MelleLio tag type prefix. This is a string which goes before the proprietary 
        '''   MelleLio tag type in URI encodings of MelleLio proprietary tags.
        ''' </summary>
        ''' <value>
        '''   "urn:mellelio:tag:".
        ''' </value>
        Public Const UriMelleLioTagTypePrefix As String = "urn:" & UrnMelleLioNamespaceId & ":tag:"

        ''' <summary>
        '''   A regular expression to match the tag type in MelleLio URI tag encodings.
        ''' </summary>
        Public Const UriMelleLioTagTypeRegexPattern As String = "[a-z]+-[0-9]+"

        ''' <summary>
        '''   A regular expression to match the tag body of a MelleLio URI tag encoding,
        '''   i.e. everything except the prefix (e.g. f-10:001) -- the tag body format depends
        '''   on the tag in question.
        ''' </summary>
        Public Const UriMelleLioTagBodyRegexPattern As String = ".+"

        ''' <summary>
        '''   A regular expression to match valid MelleLio tag URI encodings.
        ''' </summary>
        Public Const UriMelleLioTagEncodingRegexPattern As String = "^" & UriMelleLioTagTypePrefix & UriMelleLioTagTypeRegexPattern & ":" & UriMelleLioTagBodyRegexPattern & "$"

        ''' <summary>
        '''   A regular expression to match valid Tag Short URI encodings. Tag Short encodings
        '''   are always on the form <c>$TAGTYPE:$DATA</c>, and just like the full URI encodings,
        '''   the body (<c>$DATA</c>) depends on the Tag Type (<c>$TAGTYPE</c>).
        ''' </summary>
        Public Const UriMelleLioTagEncodingRegexPatternTagShort As String = "^" & UriMelleLioTagTypeRegexPattern & ":" & UriMelleLioTagBodyRegexPattern & "$"

        ''' <summary>
        '''   The MelleLio NonEPC tag type, in lower case.
        '''   The string contains the MelleLio tag type in lower case, e.g. "f-10".
        ''' </summary>
        ''' <value>
        '''   The MelleLio Non-EPC tag type, in lower case.
        ''' </value>
        Protected MustOverride ReadOnly Property _UriTagType() As String

#Region " Constructors and Initializations "

        ''' <summary>
        '''   Default constructor -- for internal tag factory use mainly. You'll need a subsequent
        '''   call to InitNonEPCTag to initialize the object given a tag encoding.
        ''' </summary>
        Protected Sub New()
        End Sub

        ''' <summary>
        ''' The caller need only know the number of bits in the tag and the general purpose Application Family Identifier
        ''' </summary>
        ''' <param name="NumBits">The number of bits in the tag</param>
        ''' <param name="AFI">The general purpose NonEPC Application Family Identifier (choose one of the AFI_NONSTD definitions)</param>
        Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte)
            Dim NumWords As Integer, PC As UInt16, EPCData() As UInt16
            NumWords = Functions.WordsForNumBits(NumBits)
            ' The word count in the PC comes from NumBits, together with the NON_EPC marking and
            ' the AFI.
            PC = Functions.EncodeProtocolControl(NumWords, NON_EPC, AFI)
            EPCData = EPCEncoding.CreateEPCDataArray(NumWords)
            Me.InitMelleLioTag(NumBits, PC, EPCData)
        End Sub

        ''' <summary>
        ''' Initializes the object with a header and subheader.
        ''' </summary>
        ''' <param name="NumBits">The number of bits in the tag</param>
        ''' <param name="AFI">The general purpose NonEPC Application Family Identifier</param>
        ''' <param name="Header">The tag type</param>
        ''' <param name="SubHeader">The tag subtype</param>
        Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal Header As Byte, ByVal SubHeader As Byte)
            Dim NumWords As Integer, PC As UInt16, EPCData() As UInt16
            NumWords = Functions.WordsForNumBits(NumBits)
            PC = Functions.EncodeProtocolControl(NumWords, NON_EPC, AFI)
            ' This matches the constructor above, except that word 2 is preset from Header and
            ' SubHeader, so NumBits must cover at least three words.
            EPCData = CreateEPCDataArray(NumWords, Header, SubHeader)
            Me.InitMelleLioTag(NumBits, PC, EPCData)
        End Sub

        ''' <summary>
        ''' If you have the EPC data from a factory, then simply initialize with it
        ''' </summary>
        ''' <param name="NumBits">The number of bits in the tag</param>
        ''' <param name="AFI">The general purpose NonEPC Application Family Identifier</param>
        ''' <param name="EPCData">The EPC data extracted from factory tags for the tag of interest</param>
        Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal EPCData() As UInt16)
            ' A Byte second argument selects this overload. A UInt16 selects the one taking a
            ' ready Gen2PC.
            Dim PC As UInt16
            ' The PC word count comes from NumBits, not from EPCData.Length.
            PC = Functions.EncodeProtocolControl(Functions.WordsForNumBits(NumBits), NON_EPC, AFI)
            InitMelleLioTag(NumBits, PC, EPCData)
        End Sub

        ''' <summary>
        ''' If you have all the data, simply initialize the object from scratch
        ''' </summary>
        ''' <param name="NumBits">The number of bits in the tag</param>
        ''' <param name="Gen2PC">The Gen2 PC for the tag of interest</param>
        ''' <param name="EPCData">The EPC data from factory tags for the tag of interest</param>
        Protected Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            ' Gen2PC is used as given. Nothing here ties its word count to NumBits or to the data
            ' length.
            Me.InitMelleLioTag(NumBits, Gen2PC, EPCData)
        End Sub

#End Region

        ''' <summary>
        ''' Returns the header stored in the upper bits of the third EPC data word.
        ''' </summary>
        Public ReadOnly Property Header() As Byte
            Get
                ' Header and subheader both live in the third word, so shorter data carries
                ' neither.
                If mEPCData.Length < 3 Then
                    Throw New Exception("Not a valid MelleLio data tag.")
                Else
                    ' Everything above the low 4 bits is the header. Word &H0123 gives header &H12
                    ' and subheader 3.
                    Return mEPCData(2) >> 4 'bitwise shift it to get rid of subheader
                End If
            End Get
        End Property

        ''' <summary>
        ''' Returns the last 4 bits of the third EPC data word.
        ''' </summary>
        Public ReadOnly Property SubHeader() As Byte
            Get
                If mEPCData.Length < 3 Then
                    Throw New Exception("Not a valid MelleLio data tag.")
                Else
                    ' The result is always in the range 0 to 15.
                    Return mEPCData(2) And &HF
                End If
            End Get
        End Property

        ''' <summary>
        '''   For MelleLio Non-EPC tags, returns "urn:mellelio:tag:TagType:", where TagType is the
        '''   MelleLio tag type.
        ''' </summary>
        ''' <value></value>
        ''' <remarks>
        '''   If the tag type is unknown, returns Nothing.
        ''' </remarks>
        Public Overrides ReadOnly Property UriTagPrefix() As String
            Get
                Dim lsTagType As String = _UriTagType

                ' A derived class with no known type gives Nothing rather than a prefix with an
                ' empty type.
                If lsTagType Is Nothing Then
                    Return Nothing
                End If

                ' Type "f-10" yields "urn:mellelio:tag:f-10:".
                Return UriMelleLioTagTypePrefix & lsTagType & ":"
            End Get
        End Property

        ''' <summary>
        '''   Inits the MelleLio tag -- must NOT accept plain NumBits plus AFI,
        '''   as this will not be unique from the base class init method.
        ''' </summary>
        ''' <param name = "NumBits">The number of bits to be encoded in the tag.</param>
        ''' <param name = "Gen2PC">The protocol control bits in the MelleLio tag.</param>
        ''' <param name = "EPCData">The EPC data words.</param>
        Protected Sub InitMelleLioTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
            ' This separate method is used so that it can be called by consumers of derived class which overload the protected New with (NumBits, Gen2PC, EPCData).
            Me.InitNonEPCTag(NumBits, Gen2PC, EPCData)
        End Sub

        Protected Sub InitMelleLioTag(ByVal NumBits As Integer, ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16, _
                                   ByVal ExpectedHeaderByte As Byte, ByVal ExpectedSubHeaderByte As Byte)
            Dim lyHeaderByte As Byte, lySubHeaderByte As Byte

            ' Base initialization runs before these checks, and the checks read the EPCData
            ' argument. Data with fewer than three words therefore fails on the index, not with
            ' the messages below.
            Me.InitMelleLioTag(NumBits, Gen2PC, EPCData)

            ' Ensures that the header is valid for the given tag type.
            lyHeaderByte = EPCData(2) >> 4
            ' This uses the same shift as Header, so a tag accepted here reports
            ' ExpectedHeaderByte from Header.
            If lyHeaderByte <> ExpectedHeaderByte Then Throw New System.ArgumentException(String.Format("Header ({0}) does not match expected value ({1}) for this tag type.", lyHeaderByte, ExpectedHeaderByte), "EPCData")

            lySubHeaderByte = EPCData(2) And &HF
            If lySubHeaderByte <> ExpectedSubHeaderByte Then Throw New System.ArgumentException(String.Format("SubHeader ({0}) does not match expected value ({1}) for this tag type.", lySubHeaderByte, ExpectedSubHeaderByte), "EPCData")
        End Sub

        Protected Shared Function CreateEPCDataArray(ByVal NumWords As Integer, ByVal Header As Byte, ByVal SubHeader As Byte) As UInt16()
            ' The upper bound NumWords - 1 gives NumWords elements, all zero apart from word 2.
            ' With fewer than three words, the write to index 2 fails.
            Dim lyEPCData(NumWords - 1) As UInt16
            ' Header fills bits 4 and up and SubHeader the low 4 bits, so a SubHeader above 15
            ' would spill into the header bits. Header &H12 with SubHeader 3 gives &H0123.
            lyEPCData(2) = (CUShort(Header) << 4) Or SubHeader
            CreateEPCDataArray = lyEPCData
        End Function

    End Class

End Namespace
