Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.GalaxyTRACK.IxreLia
Imports FilterValues = RenleTro.GalaxyTRACK.IxreLia.BRIREZO96.FilterValues

' The spa tag (BRIREZO96) through the tag-data library, with the sub-factory registered as frmMain registers it.
Public Class TagEncodingTests

    Public Sub New()
        ' Runs before each test, because each test gets its own instance of the class.
        BRIREZO96Factory.Register()
    End Sub

    ''' <summary>
    ''' Type and fields are compared, not references, because every decode builds a new object.
    ''' </summary>
    Private Shared Sub AssertSameTag(ByVal expected As BRIREZO96, ByVal actual As EPCEncoding)
        Dim tag As BRIREZO96 = TryCast(actual, BRIREZO96)
        Assert.NotNull(tag)
        Assert.Equal(expected.FilterValue, tag.FilterValue)
        Assert.Equal(expected.MfrDate, tag.MfrDate)
        Assert.Equal(expected.SerialNumber, tag.SerialNumber)
        Assert.Equal(expected.UniqueId, tag.UniqueId)
    End Sub

    <Fact>
    Public Sub TagReadsBackFromWordsHexAndUri()
        For Each serial As String In {"A000042", "1234567"}
            ' The 13:45 time is dropped: MfrDate keeps only the day, 2024-02-29, a leap day. The
            ' display string is the date, a dot and the serial, for example "2024-02-29.A000042".
            Dim tag As New BRIREZO96(FilterValues.Taggant, New Date(2024, 2, 29, 13, 45, 0), serial)
            Assert.Equal(New Date(2024, 2, 29), tag.MfrDate)
            Assert.Equal(serial, tag.SerialNumber)
            Assert.Equal("2024-02-29." & serial, tag.GetDisplayString())

            ' Initialize Spa Tag writes PC + EPC words; Inventory and the write check read them back.
            Dim written As UShort() = DirectCast(EPCEncodingFactory.Create(tag), EPCMemory).GetFullData()
            ' The first word is the PC and the rest are the EPC words, as a read hands them back.
            ' The factory must turn them into a BRIREZO96 again.
            Dim read As EPCEncoding = EPCEncodingFactory.Create(New EPCMemory(written(0), written.Skip(1).ToArray()))
            AssertSameTag(tag, read)
            ' Raw memory built from the decoded tag's own words must equal the tag it was written
            ' from.
            Assert.True(DirectCast(read, EPCMemory).Equals(tag))
            ' Locate: the server's EPC hex.
            AssertSameTag(tag, BRIREZO96.TryConvertTagHexToBRIREZO96(tag.GetHexStringFull()))
            Dim parsed As EPCEncoding = Nothing
            Assert.True(EPCEncodingFactory.TryParse(tag.GetTagUriString(), parsed))
            AssertSameTag(tag, parsed)
            ' A URI made from raw memory with the same PC and EPC still parses back to the spa
            ' tag.
            Assert.True(EPCEncodingFactory.TryParse(New EPCMemory(tag.ProtocolControl, tag.GetEPCData()).GetTagUriString(), parsed))
            AssertSameTag(tag, parsed)
        Next
    End Sub

    <Fact>
    Public Sub OtherTagDataStaysPlainMemory()
        ' Six zero words are 96 bits, which give a raw URI of 24 zero hex digits.
        Dim blank As EPCEncoding = EPCEncodingFactory.Create(New EPCMemory(&H3000US, New UShort(5) {}))
        Assert.IsType(Of EPCMemory)(blank)
        Assert.Equal("urn:epc:raw:96.x000000000000000000000000", blank.GetTagUriString())
        ' BRIREZO AFI and word count, but no date or serial in the words.
        Dim pc As UShort = BRIREZO96.FilterValueToGen2PC(FilterValues.Grouping)
        ' Even with the PC for a BRIREZO filter value, all-zero words do not decode as a spa tag.
        Assert.IsNotType(Of BRIREZO96)(EPCEncodingFactory.Create(New EPCMemory(pc, New UShort(5) {})))
        Dim parsed As EPCEncoding = Nothing
        Assert.False(EPCEncodingFactory.TryParseHex("3110.0000", parsed))
        ' Text that is not hex gives Nothing, not an exception.
        Assert.Null(BRIREZO96.TryConvertTagHexToBRIREZO96("not hex"))
    End Sub

    <Fact>
    Public Sub BadSerialsAreRefused()
        Dim d As New Date(2020, 6, 1)
        ' A serial with six or eight characters, a lowercase letter or a non-digit is invalid.
        For Each serial As String In {"A00042", "A0000042", "a000042", "A00004X"}
            Assert.Throws(Of EPCFieldInvalidException)(Function() New BRIREZO96(FilterValues.SingleItem, d, serial))
        Next
        ' These are well-formed serials that are out of range.
        For Each serial As String In {"A000000", "0999999"}
            Assert.Throws(Of EPCFieldOutOfRangeException)(Function() New BRIREZO96(FilterValues.SingleItem, d, serial))
        Next
    End Sub

    <Fact>
    Public Sub BadDatesAreRefused()
        ' The last day of 2013 is out of range, while February 30 is not a date at all and is
        ' refused as invalid.
        Assert.Throws(Of EPCFieldOutOfRangeException)(Function() New BRIREZO96(FilterValues.SingleItem, #12/31/2013#, "A000001"))
        Assert.Throws(Of EPCFieldInvalidException)(Function() New BRIREZO96(FilterValues.SingleItem, "2015-02-30", "A000001"))
    End Sub

End Class
