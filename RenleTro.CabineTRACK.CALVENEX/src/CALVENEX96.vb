' Maps a 96-bit EPC tag memory onto named fields and back, and converts between tag words, hex
' strings, raw URIs and a dotted tag URI. Each property reads or writes a fixed bit range of the
' EPC through GetEPCField and SetEPCField. Item number and shift date go through their own encoder
' and decoder pairs. The filter value is held in the Gen2 protocol control word as an AFI of 8 to
' 10. GetEncodingString and ParseTagEncodingURI are the text forms of the same ten fields, IsValid
' re-checks each EPC field against the same limits, and the Try conversions hand parsing to
' EPCEncodingFactory and keep the result only when it is a CALVENEX96.
Option Explicit On
Option Strict On
Imports RenleTro.RFID.EPCglobal.TDS.EPCEncoding
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal.TDS.Functions
Imports RenleTro.Utility
Imports System.Text.RegularExpressions
Imports RenleTro.CabineTRACK.CALVENEX.MelleLio
''' <summary>
''' CALVENEX encoding scheme based on a 96-bit EPC tag.  Includes item number, mfr code, plant code, station ID, shift date, shift, and serial number.
''' </summary>
<CLSCompliant(False)>
Partial Public Class CALVENEX96
    Inherits MelleLioTag
    Implements IAWCTag, IComparable(Of CALVENEX96), IEquatable(Of CALVENEX96)

#Region "Validation Properties"
    ''' <summary>
    ''' Ninety-six bits are six 16-bit words; FilterValueToGen2PC and IsValidGen2PC derive the PC
    ''' word length from this value, and the word-array conversions expect exactly six EPC words.
    ''' </summary>
    Public Const NumBits As Integer = 96
    Public Const EncodingScheme As String = "CALVENEX-96"
    Public Const UriTagType As String = "calvenex-96"
    Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:calvenex-96:"

#Region "Validation Regex Patterns"

    Private Const UriRegexPattern_FilterValue as string = "[0-2]"
    Private Const UriRegexPattern_ProcCode As String = "[0-7]"
    ''' <summary>
    ''' One letter, then 7 to 12 digits, in line with MinItemRefLength and MaxItemRefLength; the
    ''' letter must be upper case because the body of the URI patterns is matched case-sensitively.
    ''' </summary>
    Public Const RegexPattern_ItemNumber As String = "[WXTP][0-9]{7,12}"
    ''' <summary>
    ''' Accepts 1 to 255 written without leading zeros, so 0, 256 or 007 fail to match.
    ''' </summary>
    Public Const RegexPattern_MfgCode As String = "([1-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])"
    ''' <summary>
    ''' Accepts 1 to 31, the range of a 5-bit field with 0 left out; StationId uses the same
    ''' pattern.
    ''' </summary>
    Public Const RegexPattern_PlantCode As String = "([1-9]|[1-2][0-9]|3[0-1])"
    Public Const RegexPattern_StationId As String = "([1-9]|[1-2][0-9]|3[0-1])"
    ''' <summary>
    ''' Years 2008 to 2031, with an optional leading zero on month and day; the pattern does not
    ''' check the day against the month, so text such as 2010-02-31 passes here.
    ''' </summary>
    Public Const RegexPattern_ShiftDate As String = "(200[8-9]|20[1-2][0-9]|203[0-1])-(0?[1-9]|1[0-2])-(0?[1-9]|[1-2][0-9]|3[0-1])"
    Public Const RegexPattern_Shift As String = "[1-3]"
    ''' <summary>
    ''' The alternatives together cover 1 to 16383, the 14-bit serial range without 0; for example
    ''' 16383 matches the last branch and 16384 matches none.
    ''' </summary>
    Public Const RegexPattern_SerialNumber As String = "([1-9]|[1-9][0-9]|[1-9][0-9][0-9]|[1-9][0-9][0-9][0-9]|1[0-5][0-9][0-9][0-9]|16[0-2][0-9][0-9]|163[0-7][0-9]|1638[0-3])"
    ''' <summary>
    ''' Ten dot-separated fields in the order GetEncodingString writes them and ParseTagEncodingURI
    ''' reads them; the process code pattern appears twice, once for the code and once for its check
    ''' copy.
    ''' </summary>
    Public Const UriRegexPatternTagBody As String = UriRegexPattern_FilterValue & "\." & _
                                                    UriRegexPattern_ProcCode & "\." & _
                                                    RegexPattern_ItemNumber & "\." & _
                                                    UriRegexPattern_ProcCode & "\." & _
                                                    RegexPattern_MfgCode & "\." & _
                                                    RegexPattern_PlantCode & "\." & _
                                                    RegexPattern_StationId & "\." & _
                                                    RegexPattern_ShiftDate & "\." & _
                                                    RegexPattern_Shift & "\." & _
                                                    RegexPattern_SerialNumber
    ''' <summary>
    ''' (?i) makes only the prefix case-insensitive and (?-i) switches that off for the body, while
    ''' ^ and $ make the whole string match or nothing.
    ''' </summary>
    Public Const UriRegexPatternTag As String = "^(?i)" & UriRegexPatternPrefix & "(?-i)" & UriRegexPatternTagBody & "$"
    ''' <summary>
    ''' The short form is the tag type and a colon, with no URN prefix before it.
    ''' </summary>
    Public Const UriRegexPatternTagShort As String = "^(?i)" & UriTagType & ":(?-i)" & UriRegexPatternTagBody & "$"

#End Region

#Region "Validation Min/Max Values"
    ''' <summary>
    ''' Filter values 0 to 2 are stored as AFI 8 to 10 by FilterValueToAFI, which is why the PC
    ''' constructor accepts only that AFI range.
    ''' </summary>
    Public Const MinFilterValue As Byte = 0, MaxFilterValue As Byte = 2
    Public Const MinProcCode As Byte = 0, MaxProcCode As Byte = 7
    ''' <summary>
    ''' The length counts the leading letter, so 8 to 13 characters means 7 to 12 digits.
    ''' </summary>
    Public Const MinItemRefLength As Integer = 8, MaxItemRefLength As Integer = 13
    ''' <summary>
    ''' Two-bit code for the item letter: W is 0, X is 1, T is 2 and P is 3.
    ''' </summary>
    Public Const MinItemAlphaCodeValue As Byte = 0, MaxItemAlphaCodeValue As Byte = 3
    ''' <summary>
    ''' Twelve nines is the largest 12-digit number and still fits in the 40 bits below the letter
    ''' code.
    ''' </summary>
    Public Const MinItemNumericValue As ULong = 0, MaxItemNumericValue As ULong = 999999999999UL
    Public Const MinMfrCode As Byte = 1, MaxMfrCode As Byte = 255 '8-bit -> max 255
    Public Const MinPlantCode As Byte = 1, MaxPlantCode As Byte = 31 '5-bit -> max 31
    Public Const MinStationId As Byte = 1, MaxStationId As Byte = 31 '5-bit -> max 31
    ''' <summary>
    ''' These bounds follow from the date encoding: the year is stored as a 5-bit offset from 2000,
    ''' so it can reach 2031 at most.
    ''' </summary>
    Public Const MinShiftDate As Date = #1/1/2008#
    Public Const MaxShiftDate As Date = #12/31/2031#
    Public Const MinShift As Byte = 1, MaxShift As Byte = 3 '2-bit, but starts at 1 (instead of 0 to 3.)
    Public Const MinSerialNumber As UInt16 = 1, MaxSerialNumber As UInt16 = &H3FFF 'Conversion in =2^14-1 -> max 14-bit value -> 16383
    ''' <summary>
    ''' The same layout is written by UniqueData and GetEncodingString.
    ''' </summary>
    Public Const ShiftDateFormat As String = "yyyy-MM-dd"

#End Region
#End Region

    Public Sub New(FilterValue As FilterValues, ProcCode As ProcessCodes, ItemNumber As String, _
                   MfrCode As Byte, PlantCode As Byte, StationId As Byte, _
                   ShiftDate As Date, Shift As Byte, SerialNumber As UInt16)
        ' The same process code is passed both as the code and as its check copy.
        Me.New(FilterValue, ProcCode, ItemNumber, ProcCode, MfrCode, PlantCode, StationId, ShiftDate, Shift, SerialNumber)
    End Sub

    ''' <summary>
    ''' Defined as AFI for EPC tags
    ''' </summary>
    Public Property FilterValue As FilterValues Implements IAWCTag.FilterValue
        Get
            ' The AFI held by the base class is turned back into a filter value and checked to
            ' be 0 to 2 on every read.
            Dim filter As FilterValues = AFIToFilterValue(MyBase.AFI)
            ValidateFilterValue(filter)
            Return filter
        End Get
        Set(value As FilterValues)
            ValidateFilterValue(value)
            ' Setting the filter assigns a whole new protocol control word built for 96 bits with
            ' the matching AFI; for example filter 1 gives AFI 9.
            mProtocolControl = FilterValueToGen2PC(value)
        End Set
    End Property

    ''' <summary>
    ''' Writes the value into both the process code and its check field so the two stay in step;
    ''' both of their setters are Protected, so this is the public way to change them.
    ''' </summary>
    Public WriteOnly Property ProcCodes As ProcessCodes Implements IAWCTag.ProcCodes
        Set(value As ProcessCodes)
            ProcCode = value
            ProcCodeCheck = value
        End Set
    End Property

    <ObsoleteAttribute("Use ProcCodes property instead")>
    Public Property ProcCode As ProcessCodes Implements IAWCTag.ProcCode
        Get
            ' Bits 95 to 93 form a 3-bit field, which matches the 0 to 7 range passed for
            ' checking.
            Return CType(CByte(GetEPCField("Proc Code", 95, 93, MinProcCode, MaxProcCode)), ProcessCodes)
        End Get
        Protected Set(value As ProcessCodes)
            SetEPCField("Proc Code", 95, 93, MinProcCode, MaxProcCode, CByte(value))
        End Set
    End Property

    ''' <summary>
    ''' Item Number
    ''' </summary>
    Public Property ItemNumber As String Implements IAWCTag.ItemNumber
        Get
            ' Bits 92 to 51 hold 42 bits, a 2-bit letter code above a 40-bit number, which
            ' DecodeItemNumber turns into text.
            Return GetEPCField("Item Number", 92, 51, New NumericDecoderDelegate(AddressOf DecodeItemNumber))
        End Get
        Set(value As String)
            SetEPCField("Item Number", 92, 51, New NumericEncoderDelegate(AddressOf EncodeItemNumber), value)
        End Set
    End Property
    Public ReadOnly Property ItemAlphaCode As Char
        Get
            ' The letter is taken from the decoded text; ItemAlphaCodeValue gives the same letter
            ' as its stored 2-bit number from bits 92 to 91.
            Return ItemNumber.Chars(0)
        End Get
    End Property
    Public ReadOnly Property ItemAlphaCodeValue As Integer
        Get
            Return CInt(GetEPCField("Item Alpha Code", 92, 91, MinItemAlphaCodeValue, MaxItemAlphaCodeValue))
        End Get
    End Property
    Public ReadOnly Property ItemNumericValue As ULong
        Get
            ' This is the lower 40 bits of the item field as stored, so a leading zero in the item
            ' number reads back here as a leading 9; for example W012345678 gives 912345678.
            Return GetEPCField("Item Numeric Value", 90, 51, MinItemNumericValue, MaxItemNumericValue)
        End Get
    End Property

    <ObsoleteAttribute("Use ProcCodes property instead")>
    Public Property ProcCodeCheck As ProcessCodes Implements IAWCTag.ProcCodeCheck
        Get
            ' Bits 50 to 48 repeat the process code, and ProcessCodesMatch compares the two
            ' copies.
            Return CType(CByte(GetEPCField("Proc Code Check", 50, 48, MinProcCode, MaxProcCode)), ProcessCodes)
        End Get
        Protected Set(value As ProcessCodes)
            SetEPCField("Proc Code Check", 50, 48, MinProcCode, MaxProcCode, CByte(value))
        End Set
    End Property
    Public Property MfrCode As Byte Implements IAWCTag.MfrCode
        Get
            ' Bits 47 to 40 begin the 48-bit block that UniqueId returns.
            Return CByte(GetEPCField("Mfr Code", 47, 40, MinMfrCode, MaxMfrCode))
        End Get
        Set(value As Byte)
            SetEPCField("Mfr Code", 47, 40, MinMfrCode, MaxMfrCode, value)
        End Set
    End Property
    ''' <summary>
    ''' Factory, plant, lab, warehouse, or aggregation facility identifier
    ''' </summary>
    Public Property PlantCode As Byte Implements IAWCTag.PlantCode
        Get
            Return CByte(GetEPCField("Plant Code", 39, 35, MinPlantCode, MaxPlantCode))
        End Get
        Set(value As Byte)
            SetEPCField("Plant Code", 39, 35, MinPlantCode, MaxPlantCode, value)
        End Set
    End Property
    ''' <summary>
    ''' Production Line to identify which press/assembly station/package was used in manufacturing
    ''' </summary>
    Public Property StationId As Byte Implements IAWCTag.StationId
        Get
            Return CByte(GetEPCField("Station Id", 34, 30, MinStationId, MaxStationId))
        End Get
        Set(value As Byte)
            SetEPCField("Station Id", 34, 30, MinStationId, MaxStationId, value)
        End Set
    End Property
    ''' <summary>
    ''' Date that shift started
    ''' </summary>
    Public Property ShiftDate As Date Implements IAWCTag.ShiftDate
        Get
            ' Bits 29 to 16 are 14 bits: a year offset from 2000 in the upper 5 and the day of the
            ' year in the lower 9, as laid out by EncodeShiftDate.
            Return GetEPCField("Shift Date", 29, 16, New DateDecoderDelegate(AddressOf DecodeShiftDate))
        End Get
        Set(value As Date)
            SetEPCField("Shift Date", 29, 16, New DateEncoderDelegate(AddressOf EncodeShiftDate), value)
        End Set
    End Property
    Public ReadOnly Property YearValue As Byte
        Get
            ' Gives the year offset that EncodeShiftDate stores, for example 15 for 2015; the date
            ' range keeps it between 8 and 31.
            Return CByte(ShiftDate.Year - 2000)
        End Get
    End Property
    Public ReadOnly Property DayOfYear As UInt16
        Get
            Return CUShort(ShiftDate.DayOfYear)
        End Get
    End Property
    ''' <summary>
    ''' Shift of the Production Line.  Valid values: 1,2,3.
    ''' </summary>
    Public Property Shift As Byte Implements IAWCTag.Shift
        Get
            Return CByte(GetEPCField("Shift", 15, 14, MinShift, MaxShift))
        End Get
        Set(value As Byte)
            SetEPCField("Shift", 15, 14, MinShift, MaxShift, value)
        End Set
    End Property
    Public Property SerialNumber As UInt16 Implements IAWCTag.SerialNumber
        Get
            ' Bits 13 to 0 are 14 bits, which caps the serial at &H3FFF.
            Return CUShort(GetEPCField("Serial Number", 13, 0, MinSerialNumber, MaxSerialNumber))
        End Get
        Set(value As UInt16)
            SetEPCField("Serial Number", 13, 0, MinSerialNumber, MaxSerialNumber, value)
        End Set
    End Property
    Public ReadOnly Property UniqueId As ULong Implements IAWCTag.UniqueId
        Get
            ' Bits 47 to 0 cover Mfr Code through Serial Number and are read as one 48-bit number
            ' with no range check.
            Return GetEPCField("Unique Id", 47, 0)
        End Get
    End Property
    Public ReadOnly Property ItemData As String Implements IAWCTag.ItemData
        Get
            ' The process codes are formatted as enum values, so a defined name is shown where
            ' GetEncodingString writes a number.
            Return String.Format("{0}.{1}.{2}", _
                                 ProcCode, _
                                 ItemNumber, _
                                 ProcCodeCheck)
        End Get
    End Property
    Public ReadOnly Property UniqueData As String Implements IAWCTag.UniqueData
        Get
            ' For example Mfr 12, Plant 3, Station 7, 2015-02-01, Shift 2 and Serial 45 give
            ' 12.3.7.2015-02-01.2.45.
            Return String.Format("{0}.{1}.{2}.{3:yyyy-MM-dd}.{4}.{5}", _
                                 MfrCode, PlantCode, StationId, _
                                 ShiftDate, Shift, SerialNumber)
        End Get
    End Property
    Public ReadOnly Property ItemCode As String Implements IAWCTag.ItemCode
        Get
            ' The plant code is padded to two digits; for example plant 5 and item W1234567 give
            ' 05W1234567.
            Return PlantCode.ToString("00") & ItemNumber
        End Get
    End Property
    Public Overrides ReadOnly Property UriTagPrefix As String Implements IAWCTag.UriTagPrefix
        Get
            Return MyBase.UriTagPrefix
        End Get
    End Property

#Region "Methods"

    Public Function ProcessCodesMatch() As Boolean Implements IAWCTag.ProcessCodesMatch
        Return (ProcCode = ProcCodeCheck)
    End Function
    Public Overrides Function GetTagUriString() As String Implements IAWCTag.GetTagUriString
        Return MyBase.GetTagUriString
    End Function
    Public Function GetFullDataAsBytes() As Byte() Implements IAWCTag.GetFullDataAsBytes
        Return MyBase.GetFullDataAsBytes
    End Function
    Public Function GetEPCData() As UInt16() Implements IAWCTag.GetEPCData
        Return MyBase.GetEPCData
    End Function
    Public Overrides Function GetEncodingString() As String Implements IAWCTag.GetEncodingString
        ' Writes the ten fields in the order of UriRegexPatternTagBody, with enums cast to numbers
        ' and the date as yyyy-MM-dd, so the text has the layout ParseTagEncodingURI expects after
        ' the tag prefix.
        Return String.Format("{0}.{1}.{2}.{3}.{4}.{5}.{6}.{7:yyyy-MM-dd}.{8}.{9}", CByte(FilterValue), CByte(ProcCode), ItemNumber, CByte(ProcCodeCheck), MfrCode, PlantCode, StationId, ShiftDate, Shift, SerialNumber)
    End Function
    Public Function GetDisplayString() As String Implements IAWCTag.GetDisplayString
        Return String.Format("Item Data:{0}, Unique Data:{1}", ItemData, UniqueData)
    End Function

#Region "IComparable and IEquatable Interface Implementations"
    Public Overrides Function GetHexStringFull() As String Implements IAWCTag.GetHexStringFull
        Return MyBase.GetHexStringFull
    End Function
    'IComparable
    Public Function CompareTo(obj As Object) As Integer
        Return Compare(Me, TryCast(obj, MelleLioTag))
    End Function
    Public Function CompareTo(other As CALVENEX96) As Integer Implements System.IComparable(Of CALVENEX96).CompareTo
        Return Compare(Me, other)
    End Function

    'IEquatable
    Public Overloads Function Equals(other As CALVENEX96) As Boolean Implements System.IEquatable(Of CALVENEX96).Equals
        ' Uses the same comparison as CompareTo, so Equals and CompareTo always agree.
        Return (Compare(Me, other) = 0)
    End Function

    Public Shared Shadows Function Compare(v1 As MelleLioTag, v2 As MelleLioTag) As Integer
        ' Both sides are compared as EPC memory. An object that is not a MelleLioTag reaches
        ' the comparison as Nothing.
        Return EPCMemory.Compare(v1, v2)
    End Function
    Public Overrides Function ToString() As String Implements IAWCTag.ToString
        Return MyBase.ToString
    End Function
#End Region

#End Region

#Region "Validators"
    Public Function IsValid() As Boolean
        Dim bIsValid As Boolean = True

        ' Fields are checked from the high bits down, and each later check runs only while all
        ' earlier ones passed.
        bIsValid = IsEPCFieldInRange("Proc Code", 95, 93, MinProcCode, MaxProcCode)
        ' The raw 42-bit field is read without a decoder and tested by attempting to decode it.
        If bIsValid Then bIsValid = IsItemNumberValid(GetEPCField("Item Number", 92, 51))
        If bIsValid Then bIsValid = IsEPCFieldInRange("Proc Code Check", 50, 48, MinProcCode, MaxProcCode)
        If bIsValid Then bIsValid = IsEPCFieldInRange("Mfr Code", 47, 40, MinMfrCode, MaxMfrCode)
        If bIsValid Then bIsValid = IsEPCFieldInRange("Plant Code", 39, 35, MinPlantCode, MaxPlantCode)
        If bIsValid Then bIsValid = IsEPCFieldInRange("Station Id", 34, 30, MinStationId, MaxStationId)
        ' The raw 14-bit date goes through DecodeShiftDate, which rejects a day past the end of
        ' its year or a date outside 2008 to 2031.
        If bIsValid Then bIsValid = IsShiftDateValid(CUShort(GetEPCField("Shift Date", 29, 16)))
        If bIsValid Then bIsValid = IsEPCFieldInRange("Shift", 15, 14, MinShift, MaxShift)
        If bIsValid Then bIsValid = IsEPCFieldInRange("Serial Number", 13, 0, MinSerialNumber, MaxSerialNumber)

        Return bIsValid
    End Function
    Public Shared Function TryConvertTagDataToCALVENEX96(Data() As UInt16) As CALVENEX96
        If Data Is Nothing Then Return Nothing
        ' The array must be the PC word followed by six EPC words; Nothing or any other length
        ' gives Nothing instead of an exception.
        If Data.Length <> 6UI + 1UI Then Return Nothing
        Dim Gen2PC As UInt16 = Data(0)
        ' The words after the PC word are split off and handed to the overload that takes the PC
        ' separately.
        Dim EPCData() As UInt16 = ArrayEx.GetSubset(Data, 1, 6)
        Return TryConvertTagDataToCALVENEX96(Gen2PC, EPCData)
    End Function
    Public Shared Function TryConvertTagDataToCALVENEX96(Gen2PC As UInt16, EPCData() As UInt16) As CALVENEX96
        If EPCData Is Nothing Then Return Nothing
        If EPCData.Length <> 6UI Then Return Nothing
        ' The factory may return a different encoding for the same words, and TryCast turns that
        ' into Nothing.
        Return TryCast(TryConvertTagDataToEPCEncoding(Gen2PC, EPCData), CALVENEX96)
    End Function
    Public Shared Function TryConvertTagHexToCALVENEX96(HexString As String) As CALVENEX96
        If String.IsNullOrEmpty(HexString) Then Return Nothing
        Return TryCast(TryConvertTagHexToEPCEncoding(HexString), CALVENEX96)
    End Function
    Public Shared Function TryConvertRawURItoCALVENEX96(RawURI As String) As CALVENEX96
        If String.IsNullOrEmpty(RawURI) Then Return Nothing
        Return TryCast(TryConvertRawURIToEPCEncoding(RawURI), CALVENEX96)
    End Function
    Public Shared Function TryConvertTagHexToEPCEncoding(TagHex As String) As EPCEncoding
        Try
            Dim output As EPCEncoding = Nothing
            ' Any exception from parsing is caught and turned into Nothing, the same as in the
            ' other Try conversions.
            EPCEncodingFactory.TryParseHex(TagHex, output)
            Return output
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Shared Function TryConvertTagDataToEPCEncoding(Gen2PC As UInt16, EPCData() As UInt16) As EPCEncoding
        Try
            ' The PC becomes four hex digits and a hyphen, followed by each EPC word as four hex
            ' digits with no separator; for example words 0012 and ABCD give 0012ABCD after the
            ' hyphen.
            Dim tagHex As String = Gen2PC.ToString("X4") & "-" & ArrayEx.AsString(EPCData, "X4", String.Empty)
            Dim output As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseHex(tagHex, output)
            Return output
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Shared Function TryConvertRawURIToEPCEncoding(RawURI As String) As EPCEncoding
        Try
            Dim output As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseRawUri(RawURI, output)
            Return output
        Catch ex As Exception
            Return Nothing
        End Try
    End Function
    Public Shared Function ParseTagEncodingURI(Uri As String) As CALVENEX96
        ' The short form "calvenex-96:..." is turned into the full URN so one pattern handles
        ' both.
        If Regex.IsMatch(Uri, UriRegexPatternTagShort) Then
            Uri = UriMelleLioTagTypePrefix & Uri
        End If
        ' The pattern is anchored, so nothing may stand before or after the URI.
        Dim calvenex96rx As Regex = New Regex(UriRegexPatternTag)
        Dim match As Match = calvenex96rx.Match(Uri)
        If match.Success() Then
            ' Splitting the full URI on colons gives urn, the scheme name, tag, the tag type and
            ' then the body at index 4; the body pattern allows no colon, so it arrives in one
            ' piece.
            Dim tagData As String = Uri.Split(":"c)(4)
            Dim tagFields As String() = tagData.Split("."c)
            'Filter Value , ProcCode , Item Number , ProcCode , Mfr Code , Plant Code , Station Id , ShiftDate , Shift , Serial Number
            Dim fv As FilterValues = CType(CByte(tagFields(0)), FilterValues)
            ' The regex has already limited each numeric field, so these CByte and CUShort
            ' conversions cannot overflow here.
            Dim proc As ProcessCodes = CType(CByte(tagFields(1)), ProcessCodes)
            Dim inum As String = tagFields(2)
            Dim procCheck As ProcessCodes = CType(CByte(tagFields(3)), ProcessCodes)
            Dim mfr As Byte = CByte(tagFields(4))
            Dim plant As Byte = CByte(tagFields(5))
            Dim sid As Byte = CByte(tagFields(6))
            ' The date stays as text, and the regex has not checked that the day exists in its
            ' month.
            Dim sdate As String = tagFields(7)
            Dim shift As Byte = CByte(tagFields(8))
            Dim sern As UInt16 = CUShort(tagFields(9))
            Try
                Return New CALVENEX96(fv, proc, inum, procCheck, mfr, plant, sid, sdate, shift, sern)
            Catch ex As Exception
                Throw ex
            End Try
        End If
        ' Reached only when neither the full form nor the short form matched.
        Throw New EPCUriInvalidException("CALVENEX-96", Uri)

    End Function
    Public Shared Function TryParseTagEncodingURI(Str As String, ByRef Tag As CALVENEX96) As Boolean
        Try
            ' Any failure, from the pattern or from building the tag, becomes False with Tag set
            ' to Nothing.
            Tag = ParseTagEncodingURI(Str)
            Return True
        Catch ex As Exception
            Tag = Nothing
            Return False
        End Try
    End Function


#End Region

#Region "Static Methods"
    Public Shared Function FilterValueToAFI(FilterValue As FilterValues) As Byte
        ' Sets bit 3 on top of the filter value; for example filter 2 gives 8 Or 2 = 10.
        Return CByte(8UI Or CByte(FilterValue))
    End Function
    Public Shared Function AFIToFilterValue(AFI As Byte) As FilterValues
        ' &HF7 clears bit 3 and keeps all other bits, so AFI 10 gives filter 2, while an AFI with
        ' higher bits set gives a value above 2, which ValidateFilterValue rejects.
        Return CType(AFI And &HF7, FilterValues)
    End Function
    Public Shared Function FilterValueToGen2PC(FilterValue As FilterValues) As UInt16
        ' The word count comes from NumBits and the toggle flag is set to True, the same two
        ' things IsValidGen2PC checks.
        Return EncodeProtocolControl(WordsForNumBits(NumBits), True, FilterValueToAFI(FilterValue))
    End Function
    Public Shared Function Gen2PCToFilterValue(Gen2PC As UInt16) As FilterValues
        Return AFIToFilterValue(GetAFIFromPC(Gen2PC))
    End Function
    Public Shared Function IsValidGen2PC(Gen2PC As UInt16) As Boolean
        'Check Word Length
        If GetNumWordsFromPC(Gen2PC) <> WordsForNumBits(NumBits) Then Return False
        'Check NSI Toggle Bit
        If Not (GetNSIToggleBitFromPC(Gen2PC)) Then Return False

        'Check AFI to Filter Value validity
        Dim AFI As Byte = GetAFIFromPC(Gen2PC)
        Try
            AFIToFilterValue(AFI)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    Public Shared Function IsValidItemNumber(ItemNumber As String) As Boolean
        Try
            ' An item number is valid exactly when EncodeItemNumber accepts it, so length, letter,
            ' digits and range are all checked in that one place.
            EncodeItemNumber(ItemNumber)
        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    Public Shared Function IsValidStationId(StationId As Byte) As Boolean
        ' These are the same 1 to 31 bounds that the StationId setter passes for checking.
        If (StationId < MinStationId) Or (StationId > MaxStationId) Then
            Return False
        End If
        Return True
    End Function
    Public Shared Function IsValidPlantCode(PlantCode As Byte) As Boolean
        If (PlantCode < MinPlantCode) Or (PlantCode > MaxPlantCode) Then
            Return False
        End If
        Return True
    End Function

#End Region

#Region "MustOverride Properties from Base Class"
    Protected Overrides ReadOnly Property _EncodingScheme As String
        Get
            Return CALVENEX96.EncodingScheme
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriTagType As String
        Get
            Return CALVENEX96.UriTagType
        End Get
    End Property

#End Region

#Region "Shared Validation Sub-Routines"
    Protected Shared Sub ValidateFilterValue(FilterValue As FilterValues)
        If (CByte(FilterValue) < MinFilterValue) Or (CByte(FilterValue) > MaxFilterValue) Then
            ' The range is checked on the byte value, so any enum value outside 0 to 2 is
            ' rejected, whether or not it has a name.
            Throw New EPCFieldOutOfRangeException("CALVENEX-96", "AFI", FilterValue, MinFilterValue, MaxFilterValue)
        End If
    End Sub
    Protected Shared Function IsItemNumberValid(EncodedItemNumber As ULong) As Boolean
        Dim fReturn As Boolean = False
        Try
            ' The decoded text is discarded; the only thing that matters is whether decoding
            ' throws.
            DecodeItemNumber(EncodedItemNumber)
            fReturn = True
        Catch ex As Exception
            fReturn = False
        End Try
        Return fReturn
    End Function
#End Region

#Region "Shared Encode/Decode Functions"

    Protected Shared Function EncodeItemNumber(ItemNumber As String) As ULong
        ' The length includes the letter, so the string must be 8 to 13 characters long.
        If ItemNumber.Length < MinItemRefLength Then
            Throw New EPCFieldInvalidException("CALVENEX-96", "Item Number", ItemNumber, "Item Number string is less than the minimum number of characters.")
        ElseIf ItemNumber.Length > MaxItemRefLength Then
            Throw New EPCFieldInvalidException("CALVENEX-96", "Item Number", ItemNumber, "Item Number string is greater than the maximum number of characters.")
        End If
        Dim alphaCode As Char = ItemNumber.Chars(0)
        Dim itemNum As String
        Dim itemNum2bit As Byte = 3  '2-bit value to prepend on original ItemNumber absent alpha-character.  Default is 3 for error-state/unknown

        ' These letter codes must be the reverse of the cases in DecodeItemNumber; lower-case
        ' letters fall to the Else branch.
        Select Case alphaCode
            Case "P"c
                itemNum2bit = 3
            Case "W"c
                itemNum2bit = 0
            Case "X"c
                itemNum2bit = 1
            Case "T"c
                itemNum2bit = 2
            Case Else
                Throw New EPCFieldInvalidException("CALVENEX-96", "Item Number", ItemNumber, "Item Number string does not begin with valid alpha character.")
        End Select
        itemNum = ItemNumber.Substring(1)
        ' Parsing would drop a leading zero from a number of more than 7 digits, so a leading 0 is
        ' stored as 9 and DecodeItemNumber turns it back; a real leading 9 is refused because it
        ' could not be told apart. For example W012345678 is stored as 912345678.
        If itemNum.Length > 7 Then
            If itemNum(0) = "9"c Then Throw New EPCFieldInvalidException("CALVENEX-96", "Item Number", ItemNumber, "First digit following alpha character should be '0-8'")
            If itemNum(0) = "0"c Then itemNum = "9" & itemNum.Substring(1)
        End If
        Dim itemNum40bit As ULong
        ' TryParse fails on letters, spaces or signs, and the length check has already limited the
        ' number of digits.
        If ULong.TryParse(itemNum, itemNum40bit) = False Then
            Throw New EPCFieldInvalidException("CALVENEX-96", "Item Number", ItemNumber, "Item Number is not entirely a numerical value.")
        End If
        If (itemNum40bit < MinItemNumericValue) OrElse (itemNum40bit > MaxItemNumericValue) Then
            Throw New EPCFieldOutOfRangeException("CALVENEX-96", "Item Number", ItemNumber, MinItemNumericValue, MaxItemNumericValue)
        End If

        ' The letter code goes above bit 40; for example T0001234 gives (2 << 40) Or 1234.
        Return (CULng(itemNum2bit) << 40) Or itemNum40bit
    End Function
    Protected Shared Function DecodeItemNumber(EncodedItemNumber As ULong) As String
        Dim AlphaChar As Char
        Select Case CByte((EncodedItemNumber >> 40) And &H3UL) ' 2-bit value in bit position 40-41 counting from 0
            Case 0 : AlphaChar = "W"c
            Case 1 : AlphaChar = "X"c
            Case 2 : AlphaChar = "T"c
            Case 3 : AlphaChar = "P"c
            Case Else : Throw New EPCFieldInvalidException("CALVENEX-96", "Item Number", EncodedItemNumber, "Could not decode the first alpha-character.")
        End Select
        Dim NumPart As ULong = EncodedItemNumber And &HFFFFFFFFFFUL 'Lower 40 bits
        If (NumPart < MinItemNumericValue) OrElse (NumPart > MaxItemNumericValue) Then Throw New EPCFieldInvalidException("CALVENEX-96", "Item Number", EncodedItemNumber, "Could not decode the numerical part of the Item Number.")
        Dim result As String
        ' Values below 10,000,000 can only come from a 7-digit item, since longer ones start with
        ' 1 to 9, so padding to seven digits restores their zeros; for example 1234 with code 2
        ' gives T0001234.
        If NumPart < 10000000 Then
            result = AlphaChar & NumPart.ToString("D7")
        Else
            result = NumPart.ToString
            ' On a longer number a leading 9 stands for the 0 that EncodeItemNumber replaced.
            If result(0) = "9"c Then
                result = "0" & result.Substring(1)
            End If
            result = AlphaChar & result
        End If
        Return result
    End Function
    Protected Shared Function IsShiftDateValid(EncodedShiftDate As UInt16) As Boolean
        Dim isValid As Boolean = True
        Try
            DecodeShiftDate(EncodedShiftDate)
            isValid = True
        Catch ex As Exception
            isValid = False
        End Try
        Return isValid
    End Function
    Protected Shared Function EncodeShiftDate(ShiftDate As Date) As UInt16
        ' The range is checked before the date is split, which keeps the year offset within the 5
        ' bits above the 9-bit day.
        If (ShiftDate < MinShiftDate) OrElse (ShiftDate > MaxShiftDate) Then Throw New EPCFieldOutOfRangeException("CALVENEX-96", "ShiftDate", ShiftDate, MinShiftDate, MaxShiftDate)
        Dim year As Integer = ShiftDate.Year
        Dim dayOfYear As Integer = ShiftDate.DayOfYear
        ' For example 2008-03-01 is day 61 of a leap year: (8 << 9) Or 61 = 4096 + 61 = 4157.
        Dim MSWord As UInt16 = CUShort((year - 2000) << 9)
        Dim LSWord As UInt16 = CUShort(dayOfYear)
        Return MSWord Or LSWord
    End Function
    Protected Shared Function DecodeShiftDate(EncodedShiftDate As UInt16) As Date
        Dim year As Integer = CUShort((EncodedShiftDate >> 9) And &H7F) 'Word 1, Mask off year 7-bit year value at bit position 16-9
        Dim fullYear As Integer = 2000 + year
        Dim dayofyear As Integer = (EncodedShiftDate) And &H1FF 'Word 1, Mask off the left-most 7-bits => 9-bit value
        ' A day number past the length of the year is rejected; for example 366 in 2009.
        If (dayofyear > CInt(IIf(Date.IsLeapYear(fullYear), 366, 365))) Then Throw New EPCFieldInvalidException("CALVENEX-96", "Shift Date", EncodedShiftDate, "Day of Year is invalid.")
        Dim newDate As Date = New Date(fullYear, 1, 1)
        ' Counting starts at 1 January, so day 1 adds nothing; 4157 decodes to year 8 and day 61,
        ' giving 2008-03-01.
        newDate = newDate.AddDays(dayofyear - 1)
        ' Years from 2000 to 2007 decode cleanly but fall before MinShiftDate and are rejected
        ' here.
        If (newDate.CompareTo(MinShiftDate) < 0) OrElse (newDate.CompareTo(MaxShiftDate) > 0) Then Throw New EPCFieldOutOfRangeException("CALVENEX-96", "Shift Date", EncodedShiftDate, MinShiftDate, MaxShiftDate)
        Return newDate
    End Function

#End Region

#Region "Protected New"
    Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
        Dim AFI As Byte = GetAFIFromPC(Gen2PC)
        ' AFI 8 to 10 is what FilterValueToAFI produces for filter values 0 to 2; any other AFI is
        ' refused before the EPC is stored.
        If (AFI < 8) OrElse (AFI > 10) Then Throw New ArgumentException(String.Format("ProtocolControl must be a valid CALVENEX-96 PC value.  Current PC Value is:{0}, AFI Value is:{1}", Gen2PC, AFI), "Gen2PC")
        InitMelleLioTag(NumBits, Gen2PC, EPCData)
    End Sub
#End Region
End Class
