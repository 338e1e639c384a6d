''' <summary>
''' 003's jobs through its own classes: decode, encode, URI, validate, register; then the rules they rest on.
''' The five factories are registered once, as a program does at start.
''' </summary>
Public Class TagTests

    Shared Sub New()
        CALVENEX96Factory.Register()
        CALVENEX128Factory.Register()
        CALVENEXBayTagFactory.Register()
        CALVENEXEmployeeFactory.Register()
        CALVENEXPlacardFactory.Register()
    End Sub

    ''' <summary>
    ''' Date1 is the shift date of Tag96. The decode test expects it back unchanged, and the URI
    ''' test expects it as 2015-03-01.
    ''' </summary>
    Private Shared ReadOnly Date1 As New Date(2015, 3, 1)

    ''' <summary>
    ''' This tag's hex is pinned in the encode test, and the export tests send that same hex string
    ''' as their observation.
    ''' </summary>
    Private Shared Function Tag96() As CALVENEX96
        Return New CALVENEX96(FilterValues.Grouping, ProcessCodes.Stained, "X012345678", 5, 3, 2, Date1, 1, 1234)
    End Function
    Private Shared Function Tag128() As CALVENEX128
        ' The sixth argument, 63, is accepted here, while the validate test shows 64 throws. The
        ' date 2012-12-31 is accepted where 2032-01-01 is refused.
        Return New CALVENEX128(FilterValues.Pallet, ProcessCodes.Finished, "A000123", 100, 31, 63, New Date(2012, 12, 31), 3, 16383)
    End Function
    ''' <summary>
    ''' There is one instance per kind, so each loop over this array reaches each of the five
    ''' registered factories once.
    ''' </summary>
    Private Shared Function AllKinds() As EPCEncoding()
        Return {Tag96(), Tag128(), New CALVENEXBayTag("A", "B7", 5, 3, 12, 1), New CALVENEXEmployee("AB12"), New CALVENEXPlacard("RED")}
    End Function

    ' PC word followed by the EPC words, as a reader gives them.
    Private Shared Function Words(t As EPCEncoding) As UShort()
        ' GetHexStringFull gives the PC word, a dash, then the EPC words. Dropping the dash leaves
        ' four hex digits per 16-bit word.
        Dim hex = t.GetHexStringFull().Replace("-", "")
        ' Integer division drops any trailing partial word. For Tag96, 4 + 24 = 28 digits give 7
        ' words, &H3109 first, then six EPC words.
        Return Enumerable.Range(0, hex.Length \ 4).Select(Function(i) Convert.ToUInt16(hex.Substring(4 * i, 4), 16)).ToArray()
    End Function

    ''' <summary>
    ''' Each kind is decoded from the word array and/or from the hex text. The placard is also given
    ''' lower-case hex, so the hex path must not depend on letter case.
    ''' </summary>
    <Fact> Sub Decode_EachKind_FromWordsAndHex()
        Dim t96 = Tag96(), t128 = Tag128(), bay = New CALVENEXBayTag("A", "B7", 5, 3, 12, 1)
        Dim emp = New CALVENEXEmployee("AB12"), plc = New CALVENEXPlacard("RED")
        ' The item number, the date and the serial 1234 all survive the 96-bit layout, so no field
        ' is truncated on the way out and back.
        Dim d96 = CALVENEX96.TryConvertTagDataToCALVENEX96(Words(t96))
        Assert.Equal("X012345678", d96.ItemNumber)
        Assert.Equal(Date1, d96.ShiftDate)
        Assert.Equal(1234US, d96.SerialNumber)
        Assert.Equal(FilterValues.Pallet, CALVENEX128.TryConvertTagHexToCALVENEX128(t128.GetHexStringFull()).FilterValue)
        Assert.Equal("A000123", CALVENEX128.TryConvertTagDataToCALVENEX128(Words(t128)).ItemNumber)
        Assert.Equal("B7", CALVENEXBayTag.TryConvertTagDataToCALVENEXBayTag(Words(bay)).Aisle)
        Assert.Equal(12US, CALVENEXBayTag.TryConvertTagHexToCALVENEXBayTag(bay.GetHexStringFull()).Slot)
        Assert.Equal("AB12", CALVENEXEmployee.TryConvertTagDataToCALVENEXEmployee(Words(emp)).BadgeId)
        Assert.Equal("RED", CALVENEXPlacard.TryConvertTagDataToCALVENEXPlacard(Words(plc)).ColorCode)
        Assert.Equal("RED", CALVENEXPlacard.TryConvertTagHexToCALVENEXPlacard(plc.GetHexStringFull().ToLower()).ColorCode)
    End Sub

    ''' <summary>
    ''' ToString must give text that EPCEncodingFactory.TryParse takes back to an object of the same
    ''' runtime type with identical hex.
    ''' </summary>
    <Fact> Sub Decode_ThroughTryParse_AsTheStationMessageDoes()
        For Each t In AllKinds()
            Dim d As EPCEncoding = Nothing
            Assert.True(EPCEncodingFactory.TryParse(t.ToString(), d))
            Assert.IsType(t.GetType(), d)
            Assert.Equal(t.GetHexStringFull(), d.GetHexStringFull())
        Next
        ' A bare hex string names no kind, so the factory picks the 96-bit kind from the PC word
        ' and the length alone. MfrCode comes back as 5, the fourth constructor argument of Tag96.
        Dim item As EPCEncoding = Nothing
        EPCEncodingFactory.TryParse("3109-2801B30A527105189E3C44D2", item)
        Assert.Equal(CByte(5), DirectCast(item, IAWCTag).MfrCode)
    End Sub

    ''' <summary>
    ''' The inputs are null, empty and plain text; hex cut short; the valid Tag96 body under other
    ''' PC words; an all-zero body; 3107-header bodies that differ from the valid bay encoding; and
    ''' a URI with the nonexistent date 2015-02-31.
    ''' </summary>
    <Theory>
    <InlineData(Nothing)> <InlineData("")> <InlineData("not a tag")> <InlineData("3109-2801B30A")>
    <InlineData("3009-2801B30A527105189E3C44D2")> <InlineData("3105-2801B30A527105189E3C44D2")>
    <InlineData("3108-000000000000000000000000")> <InlineData("3107-0109414237000000000000")>
    <InlineData("3107-010241423700000000000001")> <InlineData("urn:mellelio:tag:calvenex-96:1.1.X012345678.1.5.3.2.2015-02-31.1.1")>
    Sub Decode_NoCalvenexKindOrMalformed_GivesNothing(text As String)
        ' t starts out non-null, so the later Assert.Null proves a failed TryParse sets its ByRef
        ' result to Nothing instead of leaving the old value.
        Dim t As EPCEncoding = New CALVENEXPlacard("X")
        Assert.False(EPCEncodingFactory.TryParse(text, t))
        Assert.Null(t)
        ' The 96-bit hex converter gets the same text, Nothing and the URI form included, and
        ' answers Nothing instead of throwing.
        Assert.Null(CALVENEX96.TryConvertTagHexToCALVENEX96(text))
    End Sub

    ''' <summary>
    ''' Each converter accepts only its own kind's encoding. The 128-bit hex is refused by the
    ''' 96-bit converter. Placard hex is refused by the employee converter even though "AB12" is a
    ''' valid badge id. A 3107 header with three EPC words is refused by the bay converter.
    ''' </summary>
    <Fact> Sub Decode_OtherKindsHex_IsNotTakenForThisKind()
        Assert.Null(CALVENEX96.TryConvertTagHexToCALVENEX96(Tag128().GetHexStringFull()))
        Assert.Null(CALVENEXEmployee.TryConvertTagHexToCALVENEXEmployee(New CALVENEXPlacard("AB12").GetHexStringFull()))
        Assert.Null(CALVENEXBayTag.TryConvertTagDataToCALVENEXBayTag(New UShort() {&H3107, 1, 2, 3}))
    End Sub

    ''' <summary>
    ''' The expected strings pin every bit of each layout, so a change to a field's order or width
    ''' in an encoder fails here first.
    ''' </summary>
    <Fact> Sub Encode_EachKind_GivesItsBitLayout()
        Assert.Equal("3109-2801B30A527105189E3C44D2", Tag96().GetHexStringFull())
        Assert.Equal("410A-000000453000000003DAC9FFD96EFFFF", Tag128().GetHexStringFull())
        Assert.Equal("3107-01024142370A0C0C00010000", New CALVENEXBayTag("A", "B7", 5, 3, 12, 1).GetHexStringFull())
        Assert.Equal("3107-010141423132202020200000", New CALVENEXEmployee("AB12").GetHexStringFull())
        Assert.Equal("3107-010052454420000000000000", New CALVENEXPlacard("RED").GetHexStringFull())
        ' &H3109 is also the first word of Tag96's hex, so the filter value is what sets the PC
        ' word the decoders read.
        Assert.Equal(&H3109US, CALVENEX96.FilterValueToGen2PC(FilterValues.Grouping))
    End Sub

    <Fact> Sub Uri_EachKind_OwnOutputFullAndShortFormParseBack()
        ' These pin the text form: fields joined by dots, and dates written yyyy-MM-dd with
        ' leading zeros.
        Assert.Equal("urn:mellelio:tag:calvenex-96:1.1.X012345678.1.5.3.2.2015-03-01.1.1234", Tag96().GetTagUriString())
        Assert.Equal("urn:mellelio:tag:calvenex-128:2.2.A000123.2.100.31.63.2012-12-31.3.16383", Tag128().GetTagUriString())
        Assert.Equal("urn:mellelio:tag:calvenex-baytag:1.2.A.B7.5.3.12.1", New CALVENEXBayTag("A", "B7", 5, 3, 12, 1).GetTagUriString())
        ' This maps each runtime type to its own ParseTagEncodingURI, so the loop can call the
        ' right kind's parser for any element of AllKinds.
        Dim parsers As New Dictionary(Of Type, Func(Of String, EPCEncoding)) From {
            {GetType(CALVENEX96), AddressOf CALVENEX96.ParseTagEncodingURI}, {GetType(CALVENEX128), AddressOf CALVENEX128.ParseTagEncodingURI},
            {GetType(CALVENEXBayTag), AddressOf CALVENEXBayTag.ParseTagEncodingURI}, {GetType(CALVENEXEmployee), AddressOf CALVENEXEmployee.ParseTagEncodingURI},
            {GetType(CALVENEXPlacard), AddressOf CALVENEXPlacard.ParseTagEncodingURI}}
        For Each t In AllKinds()
            Dim full = t.GetTagUriString()
            Dim viaFactory As EPCEncoding = Nothing
            ' The factory takes the full URI as well as hex and ToString output.
            Assert.True(EPCEncodingFactory.TryParse(full, viaFactory))
            Assert.Equal(t.GetHexStringFull(), viaFactory.GetHexStringFull())
            Assert.Equal(t.GetHexStringFull(), parsers(t.GetType())(full).GetHexStringFull())
            ' Each parser also takes the short form with the "urn:mellelio:tag:" prefix removed.
            Assert.Equal(t.GetHexStringFull(), parsers(t.GetType())(full.Replace("urn:mellelio:tag:", "")).GetHexStringFull())
        Next
        ' The raw converters take the short form, and the 96-bit one accepts a date without
        ' leading zeros, 2015-3-1.
        Assert.Equal("X012345678", CALVENEX96.TryConvertRawURItoCALVENEX96("calvenex-96:1.1.X012345678.1.5.3.2.2015-3-1.1.1234").ItemNumber)
        Assert.Equal(16383US, CALVENEX128.TryConvertRawURItoCALVENEX128("calvenex-128:2.2.A000123.2.100.31.63.2012-12-31.3.16383").SerialNumber)
    End Sub

    <Fact> Sub Uri_BayValuesOfAnyWidth_RoundTrip()
        ' These are edge values: 127 is the largest the first number may be (128 throws in the
        ' validate test), 0 is the smallest, and 65535 fills a UShort.
        Dim bay = New CALVENEXBayTag("Z", "09", 127, 0, 1023, 65535)
        Dim back As CALVENEXBayTag = Nothing
        Assert.True(CALVENEXBayTag.TryParseTagEncodingURI(bay.GetTagUriString(), back))
        ' Equals is used here rather than hex, so every field, not only the encoded bits, must
        ' survive the URI.
        Assert.True(bay.Equals(back))
    End Sub

    <Fact> Sub Uri_Malformed_IsRefused()
        Dim t96 As CALVENEX96 = Nothing, emp As CALVENEXEmployee = Nothing
        ' Text before the urn, and a first field of 3 where the valid URIs use 1 or 2, make the
        ' Try form return False.
        Assert.False(CALVENEX96.TryParseTagEncodingURI("x urn:mellelio:tag:calvenex-96:1.1.X012345678.1.5.3.2.2015-03-01.1.1234", t96))
        Assert.False(CALVENEX96.TryParseTagEncodingURI("urn:mellelio:tag:calvenex-96:3.1.X012345678.1.5.3.2.2015-03-01.1.1234", t96))
        ' A lower-case badge id is refused in a URI just as the constructor refuses it.
        Assert.False(CALVENEXEmployee.TryParseTagEncodingURI("urn:mellelio:tag:calvenex-employee:1.1.ab12", emp))
        ' The non-Try parser reports a bad URI by throwing EPCUriInvalidException, not by
        ' returning Nothing.
        Assert.Throws(Of EPCUriInvalidException)(Function() CALVENEXPlacard.ParseTagEncodingURI("urn:mellelio:tag:calvenex-placard:1.1.RED"))
    End Sub

    <Fact> Sub Validate_OutOfRangeFields_AreRejectedWithReasons()
        ' Numeric range faults throw EPCFieldOutOfRangeException. Faults in characters or length
        ' throw EPCFieldInvalidException, with a message naming the rule.
        Assert.Throws(Of EPCFieldOutOfRangeException)(Function() New CALVENEX96(CType(3, FilterValues), 0, "W1234567", 1, 1, 1, Date1, 1, 1))
        Assert.Throws(Of EPCFieldOutOfRangeException)(Function() New CALVENEX96(0, 0, "W1234567", 0, 1, 1, Date1, 1, 1))
        Assert.Throws(Of EPCFieldOutOfRangeException)(Function() New CALVENEX128(0, 0, "A1234567", 1, 1, 64, Date1, 1, 1))
        Assert.Throws(Of EPCFieldOutOfRangeException)(Function() New CALVENEX128(0, 0, "A1234567", 1, 1, 1, New Date(2032, 1, 1), 1, 1))
        Assert.Throws(Of EPCFieldOutOfRangeException)(Function() New CALVENEXBayTag("A", "B7", 128, 0, 0, 0))
        Assert.Contains("shorter than the minimum", Assert.Throws(Of EPCFieldInvalidException)(Function() New CALVENEXBayTag("A", "B", 1, 1, 1, 1)).Message)
        Assert.Contains("other than 0-9 and A-Z", Assert.Throws(Of EPCFieldInvalidException)(Function() New CALVENEXBayTag("a", "B7", 1, 1, 1, 1)).Message)
        Assert.Throws(Of EPCFieldInvalidException)(Function() New CALVENEXEmployee("ab1X"))
        Assert.Throws(Of EPCFieldInvalidException)(Function() New CALVENEXPlacard("A-B"))
        ' The IsValid functions hand back the reason through the ByRef argument. A passing call
        ' sets it to Nothing, as the GRN case shows after the failed call left text in it.
        Dim reason As String = Nothing
        Assert.False(CALVENEXEmployee.IsValidEmployeeBadgeId("AB-1", reason))
        Assert.Equal("The employee badge id may hold only the characters 0-9 and A-Z.", reason)
        Assert.False(CALVENEXPlacard.IsValidColorCode("A-B", reason))
        Assert.Equal("TAG_DISPLAY_TEXT_CODE has invalid character(s).", reason)
        Assert.True(CALVENEXPlacard.IsValidColorCode("GRN", reason))
        Assert.Null(reason)
        Assert.False(CALVENEX96.IsValidPlantCode(32))
        Assert.False(CALVENEX128.IsValidStationId(0))
    End Sub

    <Fact> Sub Validate_ItemNumbers_KeepTheirDigits()
        Assert.True(CALVENEX96.IsValidItemNumber("P0000001"))
        Assert.False(CALVENEX96.IsValidItemNumber("W123456"))      ' 6 digits would come back as 7
        Assert.False(CALVENEX96.IsValidItemNumber("X912345678"))   ' a leading 9 stands for 0
        Assert.False(CALVENEX96.IsValidItemNumber("A1234567"))
        Assert.False(CALVENEX128.IsValidItemNumber("11234567"))
        Assert.False(CALVENEX128.IsValidItemNumber("A1234567890123"))
        ' Item numbers of 8, 12 and 13 characters keep their leading zeros after encoding and
        ' decoding.
        For Each item In {"P0000001", "T00012345678", "W899999999999"}
            Assert.Equal(item, CALVENEX96.TryConvertTagHexToCALVENEX96(New CALVENEX96(0, 0, item, 1, 1, 1, Date1, 1, 1).GetHexStringFull()).ItemNumber)
        Next
        Assert.Equal("Z000000000001", CALVENEX128.TryConvertTagHexToCALVENEX128(New CALVENEX128(0, 0, "Z000000000001", 1, 1, 1, Date1, 1, 1).GetHexStringFull()).ItemNumber)
    End Sub

    ''' <summary>
    ''' The second Register must not add a duplicate that would change which factory answers.
    ''' </summary>
    <Fact> Sub Register_FactoriesTellKindsApartByWordCountAndHeader()
        CALVENEX128Factory.Register()   ' registering again changes nothing
        Dim t As EPCEncoding = Nothing
        Assert.True(EPCEncodingFactory.TryParse(Tag128().GetHexStringFull(), t))
        Assert.IsType(Of CALVENEX128)(t)
        ' TryParseHex accepts an "x" or a ":" between the PC word and the EPC words, as well as a
        ' dash.
        Assert.True(EPCEncodingFactory.TryParseHex("3107x010141423132202020200000", t))
        ' Employee and placard hex share the 3107 header and the word count, differing only from
        ' the first EPC word on, so the factories must check that content.
        Assert.IsType(Of CALVENEXEmployee)(t)
        Assert.True(EPCEncodingFactory.TryParseHex("3107:010052454420000000000000", t))
        Assert.IsType(Of CALVENEXPlacard)(t)
        ' Instance gives the same object on every read.
        Assert.Same(CALVENEX128Factory.Instance, CALVENEX128Factory.Instance)
    End Sub

    <Fact> Sub Rules_ContentChecks_RejectWhatTheGettersCannotRead()
        ' Each string matches a valid encoding's header and length but holds a value the getters
        ' could not turn back into a field, so the converters check content as well.
        Assert.Null(CALVENEX128.TryConvertTagHexToCALVENEX128("4108-000001453000000003DAC9FFD96EFFFF"))   ' RFU 1
        Assert.Null(CALVENEX96.TryConvertTagHexToCALVENEX96("3109-2801B30A527105189E3C0000"))          ' shift 0, serial 0
        Assert.Null(CALVENEX96.TryConvertTagHexToCALVENEX96("3109-2801B30A527105189FFF44D2"))          ' day of year 511
        Assert.Null(CALVENEXEmployee.TryConvertTagHexToCALVENEXEmployee("3107-010141203132202020200000"))   ' "A 12"
        Assert.Null(CALVENEXPlacard.TryConvertTagHexToCALVENEXPlacard("3107-010041204220000000000000"))   ' "A B"
    End Sub

    <Fact> Sub Rules_CompareOrdersByEPCAsUnsignedNumber()
        Dim a = New CALVENEXPlacard("A"), b = New CALVENEXPlacard("B")
        Assert.True(a.CompareTo(b) < 0)
        Assert.True(b.CompareTo(a) > 0)
        Assert.True(a.Equals(New CALVENEXPlacard("A")))
        ' Compared with a String rather than a tag, the tag comes out greater instead of throwing.
        Assert.True(a.CompareTo("A") > 0)
        Assert.Equal(0, Tag96().CompareTo(Tag96()))
    End Sub

End Class
