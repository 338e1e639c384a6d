Option Strict On
Option Explicit On
Option Infer Off

Imports System.Collections.Generic
Imports System.Text.RegularExpressions

Imports RenleTro
Imports RenleTro.Utility
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.RFID.EPCglobal.TDS.EPCEncoding
Imports RenleTro.CabineTRACK.CALVENEX.MelleLio


'''
''' <summary>
''' Represents a 128-bit CALVENEX EPCglobal tag.
''' </summary>
'''
Partial Public Class CALVENEX128
    Inherits MelleLioTag
    Implements IAWCTag
    Implements IComparable(Of CALVENEX128)
    Implements IEquatable(Of CALVENEX128)


#Region " 128-Bit CALVENEX Tag Constants "

    ''' <summary>
    ''' Gets the number of bits that make up the 128-bit <see cref="CALVENEX128"/> EPC.
    ''' </summary>
    ''' <remarks>The length is 128 bits.</remarks>
    Public Const NumBits As Integer = 128

    ''' <summary>
    ''' The EPC URI tag type.
    ''' </summary>
    Public Const EncodingScheme As String = "CALVENEX-128"

    ''' <summary>
    ''' Gets the URI tag type.
    ''' </summary>
    Public Const UriTagType As String = "calvenex-128"

    ''' <summary>
    ''' Gets the "head" of the URI to which the content of the encoding is appended.
    ''' </summary>
    Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:calvenex-128:"


#Region " 128-Bit CALVENEX Content Regex Patterns "

    ''' <summary>
    ''' The regular expression pattern representing a filter value's valid content.
    ''' </summary>
    Private Const UriRegexPattern_FilterValue As String = "[0-2]"

    ''' <summary>
    ''' The regular expression pattern representing a process code's valid content.
    ''' </summary>
    Private Const UriRegexPattern_ProcCode As String = "[0-7]"

    ''' <summary>
    ''' The regular expression pattern representing an item number's valid content.
    ''' </summary>
    Public Const RegexPattern_ItemNumber As String = "[A-Z][0-9]{6,12}"

    ''' <summary>
    ''' The regular expression pattern representing a manufacturer code's valid content.
    ''' </summary>
    Public Const RegexPattern_MfgCode As String = "([1-9]|[1-9][0-9]|1[0-1][0-9]|12[0-7])"

    ''' <summary>
    ''' The regular expression pattern representing a plant code's valid content.
    ''' </summary>
    Public Const RegexPattern_PlantCode As String = "([1-9]|[1-2][0-9]|3[0-1])"

    ''' <summary>
    ''' The regular expression pattern representing a station ID's valid content.
    ''' </summary>
    Public Const RegexPattern_StationId As String = "([1-9]|[1-5][0-9]|6[0-3])"

    ''' <summary>
    ''' The regular expression pattern representing a valid shift date.
    ''' </summary>
    Public Const RegexPattern_ShiftDate As String = "(200[8-9]|20[1-2][0-9]|203[0-1])-(0?[1-9]|1[0-2])-(0?[1-9]|[1-2][0-9]|3[0-1])"

    ''' <summary>
    ''' The regular expression pattern representing a valid shift value.
    ''' </summary>
    Public Const RegexPattern_Shift As String = "[1-3]"

    ''' <summary>
    ''' The regular expression pattern representing a valid serial number.
    ''' </summary>
    Public Const RegexPattern_SerialNumber As String = "([1-9]|[1-9][0-9]|[1-9][0-9][0-9]|[1-9][0-9][0-9][0-9]|1[0-5][0-9][0-9][0-9]|16[0-2][0-9][0-9]|163[0-7][0-9]|1638[0-3])"

    ''' <summary>
    ''' The regular expression pattern representing the URI tag's "body."
    ''' </summary>
    Public Const UriRegexPatternTagBody As String = UriRegexPattern_FilterValue + "\." +
                                                    UriRegexPattern_ProcCode + "\." +
                                                    RegexPattern_ItemNumber + "\." +
                                                    UriRegexPattern_ProcCode + "\." +
                                                    RegexPattern_MfgCode + "\." +
                                                    RegexPattern_PlantCode + "\." +
                                                    RegexPattern_StationId + "\." +
                                                    RegexPattern_ShiftDate + "\." +
                                                    RegexPattern_Shift + "\." +
                                                    RegexPattern_SerialNumber

    ''' <summary>
    ''' The regular expression to match the URI representation.
    ''' </summary>
    Public Const UriRegexPatternTag As String = "^(?i)" +
                                                UriRegexPatternPrefix + "(?-i)" +
                                                UriRegexPatternTagBody +
                                                "$"

    ''' <summary>
    ''' The regular expression to match the "short" URI tag representation.
    ''' </summary>
    Public Const UriRegexPatternTagShort As String = "^(?i)" +
                                                UriTagType + ":(?-i)" +
                                                UriRegexPatternTagBody +
                                                "$"

#End Region


#Region " 128-Bit CALVENEX Content Ranges "

    ''' <summary>
    ''' Indicates the minimum filter value that can be stored in the epc content.
    ''' </summary>
    Public Const MinFilterValue As Byte = &H0

    ''' <summary>
    ''' Indicates the maximum filter value that can be stored in the epc content.
    ''' </summary>
    Public Const MaxFilterValue As Byte = &H2

    ''' <summary>
    ''' Indicates the minimum process code that can be stored in the epc content.
    ''' </summary>
    Public Const MinProcCode As Byte = &H0

    ''' <summary>
    ''' Indicates the maximum process code that can be stored in the epc content.
    ''' </summary>
    Public Const MaxProcCode As Byte = &H7

    ''' <summary>
    ''' Indicates the minimum length of the supported Part/Item Number.
    ''' </summary>
    Public Const MinItemRefLength As Integer = 7

    ''' <summary>
    ''' Indicates the maximum length of the supported Part/Item Number.
    ''' </summary>
    Public Const MaxItemRefLength As Integer = 13

    ''' <summary>
    ''' Indicates the minimum number of numeric significant digits.
    ''' </summary>
    Public Const MinItemNumericSigDigValue As Byte = &H6

    ''' <summary>
    ''' Indicates the maximum number of numeric significant digits.
    ''' </summary>
    Public Const MaxItemNumericSigDigValue As Byte = &HC

    ''' <summary>
    ''' Indicates the minimum numeric code value supported by the alphanumeric 36-base system.
    ''' </summary>
    Public Const MinItemAlphaCodeValue As Byte = 10

    ''' <summary>
    ''' Indicates the maximum numeric code value supported by the alphanumeric 36-base system.
    ''' </summary>
    Public Const MaxItemAlphaCodeValue As Byte = 35

    ''' <summary>
    ''' Indicates the minimum numeric value of the Part/Item Number without alphanumeric representative.
    ''' </summary>
    Public Const MinItemNumericValue As ULong = &H0

    ''' <summary>
    ''' Indicates the maximum numeric value of the Part/Item Number without alphanumeric representative.
    ''' </summary>
    Public Const MaxItemNumericValue As ULong = &HE8D4A50FFFUL

    ''' <summary>
    ''' Indicates the minimum value of the manufacturer code that can be stored in the epc content.
    ''' </summary>
    Public Const MinMfrCode As Byte = &H1

    ''' <summary>
    ''' Indicates the maximum value of the manufacturer code that can be stored in the epc content.
    ''' </summary>
    Public Const MaxMfrCode As Byte = &H7F

    ''' <summary>
    ''' Indicates the minimum plant code that can be stored in the epc content.
    ''' </summary>
    Public Const MinPlantCode As Byte = &H1

    ''' <summary>
    ''' Indicates the maximum plant code that can be stored in the epc content.
    ''' </summary>
    Public Const MaxPlantCode As Byte = &H1F

    ''' <summary>
    ''' Indicates the minimum station ID that can be stored in the epc content.
    ''' </summary>
    Public Const MinStationId As Byte = &H1

    ''' <summary>
    ''' Indicates the maximum station ID that can be stored in the epc content.
    ''' </summary>
    Public Const MaxStationId As Byte = &H3F

    ''' <summary>
    ''' Indicates the minimum shift date that can be stored in the epc content.
    ''' </summary>
    Public Const MinShiftDate As DateTime = #1/1/2008#

    ''' <summary>
    ''' Indicates the maximum shift date that can be stored in the epc content.
    ''' </summary>
    Public Const MaxShiftDate As DateTime = #12/31/2031#

    ''' <summary>
    ''' Indicates the minimum shift value that can be stored in the epc content.
    ''' </summary>
    Public Const MinShift As Byte = &H1

    ''' <summary>
    ''' Indicates the maximum shift value that can be stored in the epc content.
    ''' </summary>
    Public Const MaxShift As Byte = &H3

    ''' <summary>
    ''' Indicates the minimum serial number value that can be stored in the epc content.
    ''' </summary>
    Public Const MinSerialNumber As UShort = &H1

    ''' <summary>
    ''' Indicates the maximum serial number value that can be stored in the epc content.
    ''' </summary>
    Public Const MaxSerialNumber As UShort = &H3FFF

    ''' <summary>
    ''' Indicates the shift date format that shall be produced when a date is converted to a string.
    ''' </summary>
    Public Const ShiftDateFormat As String = "yyyy-MM-dd"

#End Region


#End Region


#Region " 128-Bit CALVENEX Tag-Specific Recognized Content "

    ''' <summary>
    ''' Initializes a 128-bit CALVENEX EPC tag from the given values.
    ''' </summary>
    '''
    Public Sub New(ByVal FilterValue As FilterValues,
                   ByVal ProcCode As ProcessCodes,
                   ByVal ItemNumber As String,
                   ByVal MfrCode As Byte,
                   ByVal PlantCode As Byte,
                   ByVal StationId As Byte,
                   ByVal ShiftDate As DateTime,
                   ByVal Shift As Byte,
                   ByVal SerialNumber As UShort)

        ' ProcCode is passed for both the process code and the check field. A tag built with
        ' this constructor therefore always starts with ProcessCodesMatch returning True.
        Me.New(FilterValue, ProcCode, ItemNumber, ProcCode, MfrCode, PlantCode, StationId, ShiftDate, Shift, SerialNumber)
    End Sub

    ''' <summary>
    ''' Gets or sets the filter value (Identity) of the tag.
    ''' </summary>
    '''
    Public Property FilterValue() As FilterValues Implements IAWCTag.FilterValue

        Get

            ' The filter value is taken from the AFI with bit 3 cleared, so AFI &H9 gives
            ' filter 1. Validating on read makes the getter throw EPCFieldOutOfRangeException
            ' if the result is outside 0 to 2.
            Dim oFilterValue As FilterValues = AFIToFilterValue(Me.AFI)
            ValidateFilterValue(oFilterValue)

            Return oFilterValue

        End Get

        Set(ByVal value As FilterValues)

            ' Validation must come first so an out-of-range value never reaches the protocol
            ' control. The whole PC is rebuilt from the filter value, including its word count
            ' and toggle bit, not just the AFI bits.
            ValidateFilterValue(value)

            ''Set Protocol Control bits
            mProtocolControl = FilterValueToGen2PC(value)

        End Set

    End Property

    ''' <summary>
    ''' Assigns <paramref name="value"/> to <see cref="ProcCode"/> and <see cref="ProcCodeCheck"/>.
    ''' </summary>
    Public WriteOnly Property ProcCodes() As ProcessCodes Implements IAWCTag.ProcCodes

        Set(ByVal value As ProcessCodes)

            ' Both fields are written with the same value because their setters are Protected.
            ' This property is the only public way to change them, and it keeps
            ' ProcessCodesMatch True.
            ProcCode = value
            ProcCodeCheck = value

        End Set

    End Property


    ''' <summary>
    ''' Gets the reserved field portion of the EPC.
    ''' </summary>
    Public Property RFU() As UInteger

        Get
            ' The fields cover all 128 bits, numbered from 127 at the most significant end:
            ' RFU 127-104 (24 bits), ProcCode 103-101 (3), ItemNumber 100-51 (50),
            ' ProcCodeCheck 50-48 (3), MfrCode 47-41 (7), PlantCode 40-36 (5), StationId 35-30
            ' (6), ShiftDate 29-16 (14), Shift 15-14 (2) and SerialNumber 13-0 (14). Changing
            ' any range shifts its neighbours. It also requires matching changes in IsValid
            ' and in the Min/Max constants.
            Return CType(GetEPCField("RFU", 127, 104, 0, 0), UInteger)
        End Get

        Set(ByVal value As UInteger)
            SetEPCField("RFU", 127, 104, 0, 0, value)
        End Set

    End Property

    ''' <summary>
    ''' Gets the first "process code" field of the CALVENEX EPC.
    ''' </summary>
    Public Property ProcCode() As ProcessCodes Implements IAWCTag.ProcCode

        Get
            Return CType(CByte(GetEPCField("Proc Code", 103, 101, MinProcCode, MaxProcCode)), ProcessCodes)
        End Get
        Protected Set(ByVal value As ProcessCodes)
            SetEPCField("Proc Code", 103, 101, MinProcCode, MaxProcCode, CByte(value))
        End Set

    End Property

    ''' <summary>
    ''' Gets the item reference number portion of the 128-bit Gen2 EPC.
    ''' </summary>
    Public Property ItemNumber() As String Implements IAWCTag.ItemNumber

        Get
            ' The 50-bit field is converted to and from text by DecodeItemNumber and
            ' EncodeItemNumber. Reading throws when the stored bits do not decode to a valid
            ' item number.
            Return GetEPCField("Item Number", 100, 51, AddressOf DecodeItemNumber)
        End Get

        Set(ByVal value As String)
            SetEPCField("Item Number", 100, 51, AddressOf EncodeItemNumber, value)
        End Set

    End Property

    ''' <summary>
    ''' Gets the second "process code" field of the CALVENEX EPC.
    ''' </summary>
    Public Property ProcCodeCheck() As ProcessCodes Implements IAWCTag.ProcCodeCheck

        Get
            Return CType(CByte(GetEPCField("Proc Code Check", 50, 48, MinProcCode, MaxProcCode)), ProcessCodes)
        End Get
        Protected Set(ByVal value As ProcessCodes)
            SetEPCField("Proc Code Check", 50, 48, MinProcCode, MaxProcCode, CByte(value))
        End Set

    End Property

    ''' <summary>
    ''' Gets the Manufacturer/Mfg code portion of the 128-bit Gen2 EPC.
    ''' </summary>
    Public Property MfrCode() As Byte Implements IAWCTag.MfrCode

        Get
            ' Seven bits hold up to 127; 0 is excluded by MinMfrCode.
            Return CByte(GetEPCField("Mfr Code", 47, 41, MinMfrCode, MaxMfrCode))
        End Get

        Set(ByVal value As Byte)
            SetEPCField("Mfr Code", 47, 41, MinMfrCode, MaxMfrCode, value)
        End Set

    End Property

    ''' <summary>
    ''' Gets the Plant Code portion of the 128-bit Gen2 EPC.
    ''' </summary>
    Public Property PlantCode() As Byte Implements IAWCTag.PlantCode

        Get
            ' Five bits hold up to 31; 0 is excluded by MinPlantCode.
            Return CByte(GetEPCField("Plant Code", 40, 36, MinPlantCode, MaxPlantCode))
        End Get

        Set(ByVal value As Byte)
            SetEPCField("Plant Code", 40, 36, MinPlantCode, MaxPlantCode, value)
        End Set

    End Property

    ''' <summary>
    ''' Gets the Station Id portion of the 128-bit Gen2 EPC.
    ''' </summary>
    Public Property StationId() As Byte Implements IAWCTag.StationId

        Get
            ' Six bits hold up to 63; 0 is excluded by MinStationId.
            Return CByte(GetEPCField("Station Id", 35, 30, MinStationId, MaxStationId))
        End Get

        Set(ByVal value As Byte)
            SetEPCField("Station Id", 35, 30, MinStationId, MaxStationId, value)
        End Set

    End Property

    ''' <summary>
    ''' Gets the Shift Date portion of the 128-bit Gen2 EPC.
    ''' </summary>
    Public Property ShiftDate() As DateTime Implements IAWCTag.ShiftDate

        Get
            ' The 14-bit field is converted by DecodeShiftDate and EncodeShiftDate rather than
            ' by a numeric range.
            Return GetEPCField("Shift Date", 29, 16, AddressOf DecodeShiftDate)
        End Get

        Set(ByVal value As DateTime)
            SetEPCField("Shift Date", 29, 16, AddressOf EncodeShiftDate, value)
        End Set

    End Property

    ''' <summary>
    ''' Gets just the year value of the shift date.
    ''' </summary>
    Public ReadOnly Property YearValue() As Byte

        Get
            ' For any valid shift date this is 8 to 31, the same as the 5-bit year part of the
            ' encoding.
            Return CByte(ShiftDate.Year - 2000)
        End Get

    End Property

    ''' <summary>
    ''' Gets just the day of year value of the shift date.
    ''' </summary>
    Public ReadOnly Property DayOfYear() As UShort

        Get
            Return CType(ShiftDate.DayOfYear, UShort)
        End Get

    End Property

    ''' <summary>
    ''' Gets the Shift portion of the 128-bit Gen2 EPC.
    ''' </summary>
    Public Property Shift() As Byte Implements IAWCTag.Shift

        Get
            ' Two bits hold up to 3; 0 is excluded by MinShift.
            Return CByte(GetEPCField("Shift", 15, 14, MinShift, MaxShift))
        End Get

        Set(ByVal value As Byte)
            SetEPCField("Shift", 15, 14, MinShift, MaxShift, value)
        End Set

    End Property

    ''' <summary>
    ''' Gets the serial number portion of the 128-bit Gen2 EPC.
    ''' </summary>
    Public Property SerialNumber() As UShort Implements IAWCTag.SerialNumber

        Get
            ' Fourteen bits hold up to 16383; 0 is excluded by MinSerialNumber.
            Return CType(GetEPCField("Serial Number", 13, 0, MinSerialNumber, MaxSerialNumber), UShort)
        End Get

        Set(ByVal value As UShort)
            SetEPCField("Serial Number", 13, 0, MinSerialNumber, MaxSerialNumber, value)
        End Set

    End Property

    ''' <summary>
    ''' Generates and returns the ID or the "unique portion" of the 128-bit Gen2 EPC.
    ''' </summary>
    Public ReadOnly Property UniqueId() As ULong Implements IAWCTag.UniqueId

        Get
            ' Bits 47-0 cover manufacturer, plant, station, shift date, shift and serial
            ' number. The item number and process codes are excluded. The value is read with
            ' no min/max, so it is the raw 48-bit value.
            Return GetEPCField("Unique Id", 47, 0)
        End Get

    End Property

    ''' <summary>
    ''' Gets the string of recognized "item data" as defined by the EPCglobal Converter Application
    ''' encoding type for the 128-bit Gen2 EPC.
    ''' </summary>
    Public ReadOnly Property ItemData() As String Implements IAWCTag.ItemData

        Get
            ' The process codes are formatted as enum values. They show as member names where
            ' a name is defined and as numbers otherwise, so this text can differ from the
            ' numeric URI form.
            Return String.Format("{0}.{1}.{2}", ProcCode, ItemNumber, ProcCodeCheck)
        End Get

    End Property

    ''' <summary>
    ''' Gets the string of recognized "unique data" as defined by the EPCglobal Converter Application
    ''' encoding type for the 128-bit Gen2 EPC.
    ''' </summary>
    Public ReadOnly Property UniqueData() As String Implements IAWCTag.UniqueData

        Get
            Return String.Format("{0}.{1}.{2}.{3:yyyy-MM-dd}.{4}.{5}", MfrCode, PlantCode, StationId, ShiftDate, Shift, SerialNumber)
        End Get

    End Property

    ''' <summary>
    ''' Gets the combination of the <see cref="PlantCode">Plant Code</see> and <see cref="ItemNumber">Item Number</see>.
    ''' </summary>
    Public ReadOnly Property ItemCode As String Implements IAWCTag.ItemCode

        Get
            ' PlantCode is not padded, so plant 5 with "A0001234" gives "5A0001234". Plant 15
            ' gives "15A0001234".
            Return String.Concat(PlantCode.ToString("0"), Me.ItemNumber)
        End Get

    End Property

    ''' <summary>
    ''' Gets the prefix of the EPC URI of this tag.
    ''' </summary>
    Public Overrides ReadOnly Property UriTagPrefix() As String Implements IAWCTag.UriTagPrefix

        Get
            ' The override returns the base value unchanged; it lets this member carry the
            ' IAWCTag Implements clause.
            Return MyBase.UriTagPrefix
        End Get

    End Property

#End Region


    ''' <summary>
    ''' Returns <c>True</c> if <see cref="ProcCode"/> equals <see cref="ProcCodeCheck"/>; otherwise <c>False</c>.
    ''' </summary>
    ''' <seealso cref="ProcCode"/>
    ''' <seealso cref="ProcCodeCheck"/>
    '''
    Public Function ProcessCodesMatch() As Boolean Implements IAWCTag.ProcessCodesMatch

        ' The two codes come from separate bit ranges, 103-101 and 50-48. A tag read from raw
        ' data or hex can hold different values in them, even though every public setter
        ' writes them equal.
        Return (ProcCode = ProcCodeCheck)

    End Function

    '''
    ''' <summary>
    ''' Gets the formatted EPC URI string that represents the content of the 128-bit CALVENEX EPC.
    ''' </summary>
    '''
    ''' <returns>A <see cref="String"/></returns>
    ''' <seealso cref="EncodingScheme"/>
    '''
    Public Overloads Overrides Function GetTagUriString() As String Implements IAWCTag.GetTagUriString

        Return MyBase.GetTagUriString

    End Function


    '''
    ''' <summary>
    ''' Returns the content/data of the CALVENEX EPC as an array of bytes, from MSB to LSB.
    ''' </summary>
    ''' <returns>An array of <see cref="Byte"/>s.</returns>
    ''' <remarks>This function is provided merely for convenience.  Please note that the content of the tag
    ''' is not represented in byte form and thus must be converted to such for the desired functionality.</remarks>
    '''
    Public Overloads Function GetFullDataAsBytes() As Byte() Implements IAWCTag.GetFullDataAsBytes

        ' Returns the base result unchanged so the member can implement IAWCTag.
        Return MyBase.GetFullDataAsBytes

    End Function

    '''
    ''' <summary>
    ''' Returns the content/data of the CALVENEX EPC into 16-bit words.
    ''' </summary>
    ''' <returns>An array of <see cref="UShort"/>s.</returns>
    ''' <remarks>This function is provided merely for convenience.</remarks>
    '''
    Public Overloads Function GetEPCData() As UShort() Implements IAWCTag.GetEPCData

        Return MyBase.GetEPCData

    End Function

    '''
    ''' <summary>
    ''' Generates and returns a formatted string which represents the encoding of this tag.
    ''' </summary>
    ''' <returns>A <see cref="String"/>.</returns>
    '''
    Public Overloads Overrides Function GetEncodingString() As String Implements IAWCTag.GetEncodingString

        ' The tag URI body, as UriRegexPatternTagBody reads it.
        Return String.Format("{0}.{1}.{2}.{3}.{4}.{5}.{6}.{7:yyyy-MM-dd}.{8}.{9}", CByte(FilterValue), CByte(ProcCode), ItemNumber, CByte(ProcCodeCheck), MfrCode, PlantCode, StationId, ShiftDate, Shift, SerialNumber)

    End Function

    '''
    ''' <summary>
    ''' Returns the string that represents the CALVENEX EPC contents in a user-friendly way.
    ''' </summary>
    ''' <returns>A <c>String</c> .</returns>
    '''
    Public Function GetDisplayString() As String Implements IAWCTag.GetDisplayString

        Return String.Format("{0} ({1})", ItemData, UniqueData)

    End Function

    '''
    ''' <summary>
    ''' Generates a string of hex digits from most significant bit to least significant bit (left to
    ''' right).
    ''' </summary>
    ''' <returns>A <see cref="String"/>.</returns>
    '''
    Public Overloads Overrides Function GetHexStringFull() As String Implements IAWCTag.GetHexStringFull

        Return MyBase.GetHexStringFull

    End Function

    '''
    ''' <summary>
    ''' Compares the current 128-bit CALVENEX EPC to <paramref name="obj"/> and returns an integer
    ''' that indicates whether the current instance precedes, follows, or occurs in the same position
    ''' in the sort order as <paramref name="obj"/>.
    ''' </summary>
    ''' <param name="obj">The object to compare to this 128-bit CALVENEX EPC instance.</param>
    ''' <returns>
    ''' <list type="bullet">
    ''' <item>A value less than 0 indicates that this 128-bit CALVENEX EPC precedes <paramref name="obj"/></item>
    ''' <item>A value of 0 indicates that this 128-bit CALVENEX EPC occurs in the same position in the sort order
    ''' as <paramref name="obj"/></item>
    ''' <item>A value greater than 0 indicates that this 128-bit CALVENEX EPC follows <paramref name="obj"/></item>
    ''' </list>
    ''' </returns>
    '''
    Public Function CompareTo(ByVal obj As Object) As Integer

        ' Any object that is not a MelleLioTag arrives at Compare as Nothing.
        Return CALVENEX128.Compare(Me, TryCast(obj, MelleLioTag))

    End Function

    '''
    ''' <summary>
    ''' Compares the current 128-bit CALVENEX EPC to <paramref name="other"/> and returns an integer that
    ''' indicates whether or not the current instance precedes, follows, or occurs in the same
    ''' position in the sort order as <paramref name="other"/>.
    ''' </summary>
    ''' <param name="other">The CALVENEX EPC to which this instance is to be compared.</param>
    ''' <returns>
    ''' <list type="bullet">
    ''' <item>A value less than 0 indicates that this 128-bit CALVENEX EPC precedes <paramref name="other"/></item>
    ''' <item>A value of 0 indicates that this 128-bit CALVENEX EPC occurs in the same position in the sort order
    ''' as <paramref name="other"/></item>
    ''' <item>A value greater than 0 indicates that this 128-bit CALVENEX EPC follows <paramref name="other"/></item>
    ''' </list>
    ''' </returns>
    '''
    Public Function CompareTo(ByVal other As CALVENEX128) As Integer Implements System.IComparable(Of CALVENEX128).CompareTo

        Return CALVENEX128.Compare(Me, other)

    End Function

    '''
    ''' <summary>
    ''' Returns a value that indicates whether the current instance is equal to <paramref name="other"/>.
    ''' </summary>
    ''' <param name="other">The object to compare to the current instance.</param>
    ''' <returns>
    ''' <list type="bullet">
    ''' <item><c>True</c> if the values are equal; otherwise, <c>False</c>.</item>
    ''' </list>
    ''' </returns>
    '''
    Public Overloads Function Equals(ByVal other As CALVENEX128) As Boolean Implements System.IEquatable(Of CALVENEX128).Equals

        ' Equality means Compare returns 0, so two tags are equal when their EPC content
        ' compares equal.
        Return (Compare(Me, other) = 0)

    End Function

    '''
    ''' <summary>
    ''' Compares two 128-bit CALVENEX EPCs as 128-bit unsigned integers.
    ''' </summary>
    ''' <param name="v1">The first value.</param>
    ''' <param name="v2">The second value.</param>
    ''' <returns>A signed integer that indicates the relative values of <paramref name="v1"/> and <paramref name="v2"/></returns>
    ''' <remarks>
    ''' <list type="bullet">
    ''' <item>A negative value indicates that, as unsigned integers, <paramref name="v1"/> precedes
    ''' <paramref name="v2"/> in the
    ''' sort order.
    ''' </item>
    ''' <item>Zero indicates that, as unsigned integers, <paramref name="v1"/> occurs in the same position in the
    ''' sort order as <paramref name="v2"/>.
    ''' </item>
    ''' <item>A positive value indicates that, as unsigned integers, <paramref name="v1"/> follows
    ''' <paramref name="v2"/> in the
    ''' sort order.
    ''' </item>
    ''' </list>
    ''' </remarks>
    '''
    Public Overloads Shared Function Compare(ByVal v1 As MelleLioTag, ByVal v2 As MelleLioTag) As Integer

        ' Takes MelleLioTag, so an CALVENEX128 can be compared with any tag of that base type.
        Return EPCMemory.Compare(v1, v2)

    End Function

    '''
    ''' <summary>
    ''' Returns the string representation of this instance.
    ''' </summary>
    '''
    Public Overrides Function ToString() As String Implements IAWCTag.ToString

        Return MyBase.ToString

    End Function

    '''
    ''' <summary>
    ''' Returns <c>True</c> if every field of the EPC holds a valid value; otherwise <c>False</c>.
    ''' </summary>
    '''
    Public Function IsValid() As Boolean

        Dim isValidChk As Boolean

        ' AndAlso stops at the first failing field. The item number and shift date are checked
        ' by decoding them rather than by a min/max range, because their valid values are not
        ' one contiguous span. Only the EPC bits are checked here; the filter value in the
        ' protocol control is not.
        isValidChk = MyBase.IsEPCFieldInRange("RFU", 127, 104, 0, 0) _
                     AndAlso MyBase.IsEPCFieldInRange("Proc Code", 103, 101, MinProcCode, MaxProcCode) _
                     AndAlso IsItemNumberValid(MyBase.GetEPCField("Item Number", 100, 51)) _
                     AndAlso MyBase.IsEPCFieldInRange("Proc Code Check", 50, 48, MinProcCode, MaxProcCode) _
                     AndAlso MyBase.IsEPCFieldInRange("Mfr Code", 47, 41, MinMfrCode, MaxMfrCode)

        ' The check continues from isValidChk, so a failure in the first group skips every
        ' check below.
        isValidChk = isValidChk _
                     AndAlso MyBase.IsEPCFieldInRange("Plant Code", 40, 36, MinPlantCode, MaxPlantCode) _
                     AndAlso MyBase.IsEPCFieldInRange("Station Id", 35, 30, MinStationId, MaxStationId) _
                     AndAlso IsShiftDateValid(CType(MyBase.GetEPCField("Shift Date", 29, 16), UShort)) _
                     AndAlso MyBase.IsEPCFieldInRange("Shift", 15, 14, MinShift, MaxShift) _
                     AndAlso MyBase.IsEPCFieldInRange("Serial Number", 13, 0, MinSerialNumber, MaxSerialNumber)

        Return isValidChk

    End Function

    '''
    ''' <summary>
    ''' Attempts to build a 128-bit CALVENEX EPC tag from content described by an array of
    ''' <see cref="UInt16">UInt16s</see>.
    ''' </summary>
    ''' <param name="Data">An array of <see cref="UShort"/>s representing the content
    ''' of the CALVENEX EPC and its Protocol Control.</param>
    ''' <returns>An CALVENEX EPC tag or 'Nothing' if the CALVENEX EPC could not be built with the
    ''' given <paramref name="Data"/>.</returns>
    '''
    Public Shared Function TryConvertTagDataToCALVENEX128(ByVal Data() As UShort) As CALVENEX128

        ' Exactly nine words are accepted: the protocol control first, then eight 16-bit words
        ' holding the 128 EPC bits.
        If Data Is Nothing Then Return Nothing
        If Data.Length <> 9 Then Return Nothing
        Dim oPC As UShort = Data(0)
        Dim oEPCData() As UShort = Data.GetSubset(1, 8)
        Return TryConvertTagDataToCALVENEX128(oPC, oEPCData)

    End Function

    '''
    ''' <summary>
    ''' Attempts to build a 128-bit CALVENEX EPC tag from content given by a specific Protocol Control
    ''' and an array of <see cref="UInt16">UInt16s</see>.
    ''' </summary>
    ''' <param name="Gen2PC">The Protocol Control which represents the 128-bit CALVENEX
    ''' EPC in a Gen2 tag.</param>
    ''' <param name="EPCData">The content of the EPC of a Gen2 tag in an array
    ''' of <see cref="UInt16">UInt16s</see>.</param>
    ''' <returns>An CALVENEX EPC tag or 'Nothing' if the CALVENEX EPC could not be built for the given
    ''' <paramref name="Gen2PC"/> and <paramref name="EPCData"/>.</returns>
    '''
    Public Shared Function TryConvertTagDataToCALVENEX128(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As CALVENEX128

        If EPCData Is Nothing Then Return Nothing
        ' Eight words times 16 bits is the 128-bit EPC. Any other length returns Nothing
        ' before the factory is called.
        If EPCData.Length <> 8 Then Return Nothing
        Dim oTag As EPCEncoding = TryConvertTagDataToEPCEncoding(Gen2PC, EPCData)
        ' TryCast returns Nothing when the factory recognises the data as a different
        ' encoding. A valid tag of another scheme therefore yields Nothing rather than an
        ' exception.
        Return (TryCast(oTag, CALVENEX128))

    End Function

    '''
    ''' <summary>
    ''' Attempts to build a 128-bit CALVENEX EPC tag from content given by a hex string.
    ''' </summary>
    ''' <param name="HexString">The content of the CALVENEX EPC in string form, most significant
    ''' digit to least significant digit.</param>
    ''' <returns>An CALVENEX EPC tag or 'Nothing' if the CALVENEX EPC could not be built for the given
    ''' <paramref name="HexString"/>.</returns>
    '''
    Public Shared Function TryConvertTagHexToCALVENEX128(ByVal HexString As String) As CALVENEX128

        If String.IsNullOrEmpty(HexString) Then Return Nothing
        ' A valid hex string for a different encoding returns Nothing here, not an exception.
        Return TryCast(TryConvertTagHexToEPCEncoding(HexString), CALVENEX128)

    End Function

    '''
    ''' <summary>
    ''' Attempts to build a 128-bit CALVENEX EPC tag from the given EPC URI string.
    ''' </summary>
    ''' <param name="RawURI">The content of the CALVENEX EPC in EPC URI form.</param>
    ''' <returns>An CALVENEX EPC tag or 'Nothing' if the CALVENEX EPC could not be built for the given
    ''' <paramref name="RawURI"/>.</returns>
    '''
    Public Shared Function TryConvertRawURItoCALVENEX128(ByVal RawURI As String) As CALVENEX128

        If String.IsNullOrEmpty(RawURI) Then Return Nothing
        Return TryCast(TryConvertRawURIToEPCEncoding(RawURI), CALVENEX128)

    End Function

#Region " CALVENEX128 into its Base RFID Equivalents "
    '''
    ''' <summary>
    ''' Attempts to build a <see cref="EPCEncoding">generic EPC encoding tag</see>
    ''' tag from content described by an hexidecimal string.
    ''' </summary>
    ''' <param name="TagHex">An hexidecimal <see cref="String"/> representing the content
    ''' of the EPC.</param>
    ''' <returns>An <see cref="EPCEncoding">generic EPC encoding tag</see> or 'Nothing'
    ''' if the tag could not be built with the given <paramref name="TagHex"/>.</returns>
    ''' <seealso cref="EPCEncodingFactory.TryParseHex"/>
    '''
    Public Shared Function TryConvertTagHexToEPCEncoding(TagHex As String) As EPCEncoding

        Try

            Dim oTag As EPCEncoding = Nothing
            ' oTag starts as Nothing and the Boolean result is not used. The caller gets
            ' whatever the factory leaves in oTag, and Nothing when the factory throws.
            EPCEncodingFactory.TryParseHex(TagHex, oTag)
            Return oTag

        Catch ex As Exception

            '' Cannot convert to a valid EPCEncoding type.
            Return Nothing

        End Try

    End Function

    '''
    ''' <summary>
    ''' Attempts to build a <see cref="EPCEncoding">generic EPC encoding tag</see>
    ''' tag from content described by an array of
    ''' <see cref="UInt16">UInt16s</see>.
    ''' </summary>
    ''' <param name="Gen2PC">The Protocol Control which represents the 128-bit CALVENEX
    ''' EPC in a Gen2 tag.</param>
    ''' <param name="EPCData">The content of the EPC in an array of
    ''' <see cref="UInt16">UInt16s</see>.</param>
    ''' <returns>An <see cref="EPCEncoding">generic EPC encoding tag</see> or 'Nothing'
    ''' if the tag could not be built with the given <paramref name="EPCData"/>.</returns>
    '''
    Public Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As EPCEncoding

        Try

            ' The hex text has four PC digits, a colon, then each EPC word as four uppercase
            ' hex digits with no separator. Eight words give 32 digits after the colon.
            Dim oTagHex As String = String.Concat(Gen2PC.ToString("X4"), ":", EPCData.AsString("X4", String.Empty))
            Dim oTag As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseHex(oTagHex, oTag)
            Return oTag

        Catch

            '' Cannot convert to a valid EPCEncoding type.
            Return Nothing

        End Try

    End Function

    '''
    ''' <summary>
    ''' Attempts to build a <see cref="EPCEncoding">generic EPC encoding tag</see>, given
    ''' the EPC URI string.
    ''' </summary>
    ''' <param name="RawURI">The content of the Gen2 tag in EPC URI form.</param>
    ''' <returns>An <see cref="EPCEncoding">generic EPC encoding tag</see> or 'Nothing'
    ''' if the tag could not be built with the given <paramref name="RawURI"/>.</returns>
    '''
    Public Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding

        Try

            Dim oTag As EPCEncoding = Nothing
            ' Parsing by URI goes through the factory, so the result may be any EPCEncoding.
            ' Callers wanting an CALVENEX128 must cast, as TryConvertRawURItoCALVENEX128 does.
            EPCEncodingFactory.TryParseRawUri(RawURI, oTag)
            Return oTag

        Catch ex As Exception

            '' Cannot convert to a 128 bit CALVENEX EPC.
            Return Nothing

        End Try

    End Function
#End Region

#Region " Encoding Factory "

    '''
    ''' <summary>
    ''' Serializes a 128-bit CALVENEX EPC from the <paramref name="Uri"/> given.
    ''' </summary>
    ''' <param name="Uri">The formatted EPC URI string of the Gen2 tag.</param>
    ''' <returns>A 128-bit CALVENEX EPC structure.</returns>
    '''
    Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As CALVENEX128

        If Regex.IsMatch(Uri, UriRegexPatternTagShort) = True Then
            Uri = UriMelleLioTagTypePrefix & Uri
        End If

        ' The pattern is anchored with ^ and $. Only the prefix is case-insensitive; (?-i)
        ' makes the body case-sensitive, so the item number's letter must be uppercase.
        If Regex.Match(Uri, UriRegexPatternTag).Success = True Then

            ' The full prefix splits into four colon-separated parts, so index 4 is the body,
            ' and the body contains no colons. The pattern guarantees exactly ten
            ' dot-separated parts. The shift date uses "-", so it stays a single part.
            Dim oSplitOnDecimal As String() = Uri.Split(":"c)(4).Split("."c)
            ' The pattern allows only digits within each field's range, for example
            ' manufacturer 1 to 127 and serial 1 to 16383. These CByte and CUShort conversions
            ' therefore cannot overflow.
            Dim oFilterValue As FilterValues = CType(CByte(oSplitOnDecimal(0)), FilterValues)
            Dim oProcCode As ProcessCodes = CType(CByte(oSplitOnDecimal(1)), ProcessCodes)
            Dim oItemNumber As String = oSplitOnDecimal(2)
            Dim oProcCodeCheck As ProcessCodes = CType(CByte(oSplitOnDecimal(3)), ProcessCodes)
            Dim oMfgCode As Byte = CByte(oSplitOnDecimal(4))
            Dim oPlantCode As Byte = CByte(oSplitOnDecimal(5))
            Dim oStationId As Byte = CByte(oSplitOnDecimal(6))
            ' The pattern limits the year to 2008-2031 to match MinShiftDate and MaxShiftDate.
            ' It accepts day 31 in any month, such as 2010-02-31.
            Dim oShiftDate As String = oSplitOnDecimal(7)
            Dim oShift As Byte = CByte(oSplitOnDecimal(8))
            Dim oSerialNumber As UShort = CUShort(oSplitOnDecimal(9))

            ' Constructor failures, such as an item number that fails EncodeItemNumber,
            ' propagate to the caller. TryParseTagEncodingURI turns them into False.
            Try
                Return New CALVENEX128(oFilterValue, oProcCode, oItemNumber, oProcCodeCheck, oMfgCode, oPlantCode, oStationId, oShiftDate, oShift, oSerialNumber)
            Catch ex As Exception
                Throw ex
            End Try

        Else

            ' Any text that does not match the full pattern ends here. The exception carries
            ' the encoding scheme and the URI as it stood after the short-form check.
            Throw New EPCUriInvalidException(EncodingScheme, Uri)

        End If

    End Function

    '''
    ''' <summary>
    ''' Provides a safe alternative to <see cref="CALVENEX128.ParseTagEncodingURI"/>.
    ''' This function returns <c>True</c> if a 128-bit CALVENEX EPC could be
    ''' parsed from <paramref name="Str"/> and outputted; otherwise this function
    ''' returns <c>False</c>.
    ''' </summary>
    ''' <param name="Str">The formatted EPC URI string of the Gen2 tag.</param>
    ''' <param name="Tag">When successful, this variable will reference a 128-bit
    ''' CALVENEX EPC upon the function's exit.</param>
    ''' <returns><c>True</c> if a 128-bit CALVENEX EPC structure could be parsed and outputted;
    ''' otherwise <c>False</c>.</returns>
    '''
    Public Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As CALVENEX128) As Boolean

        ' Every exception becomes False with Tag set to Nothing. This includes
        ' ArgumentNullException from Regex when Str is Nothing.
        Try
            Tag = ParseTagEncodingURI(Str)
            Return True
        Catch
            Tag = Nothing
            Return False
        End Try

    End Function

#End Region

#Region " CALVENEX Encoding Functions "

    '''
    ''' <summary>
    ''' Converts a value which represents the filter value to its AFI value.
    ''' </summary>
    ''' <param name="FilterValue">The filter value to be encoded.</param>
    ''' <returns>An <see cref="Byte"/> value that represents the resulting AFI value.</returns>
    ''' <seealso cref="FilterValues"/>
    '''
    Public Shared Function FilterValueToAFI(ByVal FilterValue As FilterValues) As Byte

        ' Bit 3 (&B1000) is always set in the AFI. For example, filter 2 gives &HA.
        ' AFIToFilterValue clears the same bit to reverse this.
        Return CByte(&B1000 Or CByte(FilterValue))

    End Function

    '''
    ''' <summary>
    ''' Returns a value which represents the filter value of the given AFI value.
    ''' </summary>
    ''' <param name="AFI">The value to be translated to a filter value.</param>
    ''' <returns><see cref="FilterValues"/> that represent the given AFI value.</returns>
    '''
    Public Shared Function AFIToFilterValue(ByVal AFI As Byte) As FilterValues

        '' Unset 4th bit.
        Return CType(AFI And Not &B1000, FilterValues)

    End Function

    '''
    ''' <summary>
    ''' Encodes a filter value into the Gen2 Protocol Control of a 128-bit CALVENEX EPC.
    ''' </summary>
    ''' <param name="FilterValue">The filter value.</param>
    ''' <returns>The Gen2 Protocol Control that carries the filter value.</returns>
    '''
    Public Shared Function FilterValueToGen2PC(ByVal FilterValue As FilterValues) As UShort

        ' The PC is built from three parts: the word count for 128 bits, the toggle bit that
        ' IsValidGen2PC requires, and the AFI from FilterValueToAFI. A PC built here therefore
        ' passes IsValidGen2PC.
        Return Functions.EncodeProtocolControl(Functions.WordsForNumBits(CALVENEX128.NumBits), True, CALVENEX128.FilterValueToAFI(FilterValue))

    End Function

    '''
    ''' <summary>
    ''' Retrieves the filter value from the given Gen2 Protocol control.
    ''' </summary>
    ''' <param name="Gen2PC">The Gen2 Protocol Control tag.</param>
    ''' <returns>The <see cref="FilterValues">filter value</see> of the tag.</returns>
    '''
    Public Shared Function Gen2PCToFilterValue(ByVal Gen2PC As UShort) As FilterValues

        Return CALVENEX128.AFIToFilterValue(Functions.GetAFIFromPC(Gen2PC))

    End Function

    '''
    ''' <summary>
    ''' Determines whether the given Gen2 Protocol Control is valid for a 128-bit CALVENEX EPC.
    ''' </summary>
    '''
    Public Shared Function IsValidGen2PC(ByVal Gen2PC As UShort) As Boolean

        ' Both the word count for 128 bits and the toggle bit must match. A PC from
        ' FilterValueToGen2PC satisfies both.
        If Functions.GetNumWordsFromPC(Gen2PC) <> Functions.WordsForNumBits(NumBits) Then

            '' Number of words does not correspond
            '' to our expected number of Data Words.
            Return False

        ElseIf Functions.GetNSIToggleBitFromPC(Gen2PC) = False Then

            '' No Numeric Indicator
            Return False

        Else

            Dim AFI As Byte = Functions.GetAFIFromPC(Gen2PC)

            Try

                CALVENEX128.AFIToFilterValue(AFI)

            Catch ex As Exception

                ' Cannot convert value to type Filter.
                Return False

            End Try

        End If

        Return True

    End Function

    '''
    ''' <summary>
    ''' Determines whether a type <see cref="String"/> is a valid ItemNumber considering
    ''' CALVENEX encoding standards.
    ''' </summary>
    ''' <param name="ItemNumber">The value to be tested.</param>
    ''' <returns><c>True</c> if the given value is valid; otherwise <c>False</c>.</returns>
    ''' <seealso cref="EncodeItemNumber"/>
    ''' <seealso cref="DecodeItemNumber"/>
    '''
    Public Shared Function IsValidItemNumber(ByVal ItemNumber As String) As Boolean

        Try

            ' Validity is defined entirely by EncodeItemNumber, so any exception it throws,
            ' including one for Nothing, makes this return False.
            EncodeItemNumber(ItemNumber)

        Catch ex As Exception

            '' Cannot convert to a values quantity.
            Return False

        End Try

        Return True

    End Function

    '''
    ''' <summary>
    ''' Determines whether a type <see cref="System.Byte">Byte</see> is a valid Station
    ''' Id value considering CALVENEX encoding standards.
    ''' </summary>
    ''' <param name="StationId">The value to be tested.</param>
    ''' <returns><c>True</c> if the given value is valid; otherwise <c>False</c>.</returns>
    ''' <seealso cref="MinStationId"/>
    ''' <seealso cref="MaxStationId"/>
    Public Shared Function IsValidStationId(ByVal StationId As Byte) As Boolean

        ' Station Ids run from 1 to 63; 0 is rejected.
        Return Not (StationId < MinStationId Or StationId > MaxStationId)

    End Function

    '''
    ''' <summary>
    ''' Determines whether a type <see cref="Byte"/> is a valid Plant Code value
    ''' considering CALVENEX encoding standards.
    ''' </summary>
    ''' <param name="PlantCode">The value to be tested.</param>
    ''' <returns><c>True</c> if the given value is valid; otherwise <c>False</c>.</returns>
    ''' <seealso cref="MinPlantCode"/>
    ''' <seealso cref="MaxPlantCode"/>
    ''' <remarks>The plant code is a 5-bit (0-31) number, thus allowed to
    ''' represent 32 unique code numbers.</remarks>
    Public Shared Function IsValidPlantCode(ByVal PlantCode As Byte) As Boolean

        ' Five bits could hold 0 to 31, but MinPlantCode is 1, so 0 is rejected.
        Return Not (PlantCode < MinPlantCode Or PlantCode > MaxPlantCode)

    End Function

    ''' <summary>
    ''' Overriding this gives base-class code this tag's scheme name, EncodingScheme.
    ''' </summary>
    Protected Overloads Overrides ReadOnly Property _EncodingScheme() As String

        Get
            Return EncodingScheme
        End Get

    End Property

    ''' <summary>
    ''' Overriding this gives base-class code this tag's URI tag type, UriTagType.
    ''' </summary>
    Protected Overloads Overrides ReadOnly Property _UriTagType() As String

        Get
            Return UriTagType
        End Get

    End Property

    Protected Shared Sub ValidateFilterValue(ByVal FilterValue As FilterValues)

        ' Shared by the FilterValue getter and setter, so reading and writing reject the same
        ' values.
        If FilterValue < MinFilterValue Or FilterValue > MaxFilterValue Then

            Throw New EPCFieldOutOfRangeException(EncodingScheme, "Filter Value", FilterValue, MinFilterValue, MaxFilterValue)

        End If

    End Sub

    Protected Shared Function IsItemNumberValid(ByVal EncodedItemNumber As ULong) As Boolean

        Try

            ' Takes the raw 50-bit field, so this checks stored bits rather than text.
            DecodeItemNumber(EncodedItemNumber)
            Return True

        Catch ex As Exception

            '' Unable to cast to a valid value.
            Return False

        End Try

    End Function

    Protected Shared Function EncodeItemNumber(ByVal ItemNumber As String) As ULong

        ' The length includes the leading letter, so 7 to 13 characters means 6 to 12 digits.
        ' A Nothing string throws NullReferenceException here, and IsValidItemNumber turns
        ' that into False.
        If ItemNumber.Length < MinItemRefLength Then

            Throw New EPCFieldInvalidException(EncodingScheme, "Item Number", ItemNumber, "Item Number is shorter than the minimum length.")

        End If

        If ItemNumber.Length > MaxItemRefLength Then

            Throw New EPCFieldInvalidException(EncodingScheme, "Item Number", ItemNumber, "Item Number exceeds the maximum length.")

        End If

        ' The first character, read as a base-36 digit, must be 10 to 35, that is, a letter. A
        ' leading digit is rejected below.
        Dim oAlphaCode As Byte = CByte(Utility.Misc.ConvertToBase(CStr(ItemNumber(0)), 36))

        If oAlphaCode < MinItemAlphaCodeValue OrElse oAlphaCode > MaxItemAlphaCodeValue Then

            Throw New EPCFieldInvalidException(EncodingScheme, "Item Number", ItemNumber, "Item Number contains an invalid Item Alpha Code.")

        End If

        Dim oItemNumericStr As String = ItemNumber.Substring(1)
        Dim oItemNumeric As ULong
        ' The digit count is stored because the numeric part alone loses leading zeros.
        ' "A0001234" and "A1234" would otherwise encode the same value.
        Dim oNumSigDigitsValue As Byte = CByte(oItemNumericStr.Length)

        ' The digit count must fit the 4-bit part of the field. Only 6 to 12 are accepted.
        If (oNumSigDigitsValue < MinItemNumericSigDigValue) OrElse (oNumSigDigitsValue > MaxItemNumericSigDigValue) Then

            Throw New EPCFieldInvalidException(EncodingScheme, "Item Number", ItemNumber, "Item Number contains an invalid Number of Significant Digits.")

        End If

        ' TryParse rejects text that is not a number and values larger than a ULong.
        If Not ULong.TryParse(oItemNumericStr, oItemNumeric) Then

            Throw New EPCFieldInvalidException(EncodingScheme, "Item Number", ItemNumber, "Item Number contains an invalid numeric value.")

        End If

        ' MaxItemNumericValue is &HE8D4A50FFF = 999,999,999,999, the largest 12-digit number.
        ' It is below 2^40, so any accepted value fits the 40 low bits of the field.
        If (oItemNumeric < MinItemNumericValue) Or (oItemNumeric > MaxItemNumericValue) Then

            Throw New EPCFieldOutOfRangeException(EncodingScheme, "Item Number", ItemNumber, MinItemNumericValue, MaxItemNumericValue)

        End If

        ' The item number field packs three parts into its 50 bits: the alpha code in bits
        ' 49-44, the digit count in bits 43-40 and the numeric value in bits 39-0. For
        ' example, "A0001234" gives alpha code 10, 7 digits and value 1234, which encodes as
        ' &HA700000004D2.
        Return (CULng(oAlphaCode) << 44) Or (CULng(oNumSigDigitsValue) << 40) Or oItemNumeric

    End Function

    Protected Shared Function DecodeItemNumber(ByVal EncodedItemNumber As ULong) As String

        ''!!! NOTICE !!! If modifying this function, also modify ItemNumber documentation as necessary.

        Dim oAlphaCode As Byte = CType((EncodedItemNumber >> 44) And &B111111UL, Byte)
        ' The character is only used after the range check below passes.
        Dim oAlphaCodeStr As Char = CType(Utility.Misc.ConvertFromBase(oAlphaCode, 36), Char)

        If oAlphaCode < MinItemAlphaCodeValue OrElse oAlphaCode > MaxItemAlphaCodeValue Then

            Throw New EPCFieldInvalidException(EncodingScheme, "Item Number Field", EncodedItemNumber, "Item Number contained an unexpected value for the Item Alpha Code.")

        End If

        ''!!! NOTICE !!! If modifying this function, also modify ItemNumber documentation as necessary.

        Dim oNumSigDigitsValue As Byte = CType(((EncodedItemNumber >> 40) And &B1111UL), Byte)

        ' Four bits can hold 0 to 15, but only 6 to 12 decode.
        If (oNumSigDigitsValue < MinItemNumericSigDigValue) OrElse (oNumSigDigitsValue > MaxItemNumericSigDigValue) Then

            Throw New EPCFieldInvalidException(EncodingScheme, "Item Number Field", EncodedItemNumber, "Item Number contained an unexpected value for the Number of Significant Digits.")

        End If

        ' The numeric part is the low 40 bits. Values from 10^12 up to 2^40 - 1 can exist in
        ' the bits but are rejected below.
        Dim oItemNumeric As ULong = EncodedItemNumber And &HFFFFFFFFFFUL

        If (oItemNumeric < MinItemNumericValue) Or (oItemNumeric > MaxItemNumericValue) Then

            Throw New EPCFieldInvalidException(EncodingScheme, "Item Number Field", EncodedItemNumber, "Item Number contained an unexpected value for the Item's Numeric Value.")

        End If

        ' The stored digit count restores leading zeros, so "A0001234" decodes back to "A" &
        ' "1234".PadLeft(7) = "A0001234". PadLeft only adds zeros and never shortens the text.
        Return oAlphaCodeStr & oItemNumeric.ToString().PadLeft(oNumSigDigitsValue, "0"c)

    End Function

    Protected Shared Function IsShiftDateValid(ByVal EncodedShiftDate As UShort) As Boolean

        Try

            DecodeShiftDate(EncodedShiftDate)
            Return True

        Catch ex As Exception

            '' Unable to cast to a valid value.
            Return False

        End Try

    End Function

    Protected Shared Function EncodeShiftDate(ByVal ShiftDate As DateTime) As UShort

        ' The time of day is not stripped before this check. 2031-12-31 at 08:00 compares
        ' greater than MaxShiftDate (midnight) and is rejected. A time on any earlier valid
        ' day passes, and the encoding drops it.
        If (ShiftDate < MinShiftDate) Or (ShiftDate > MaxShiftDate) Then

            Throw New EPCFieldOutOfRangeException(EncodingScheme, "Shift Date", ShiftDate, MinShiftDate, MaxShiftDate)

        End If

        Dim oYearValue As Integer = ShiftDate.Year
        Dim oDayOfYearValue As Integer = ShiftDate.DayOfYear

        ' The 14-bit shift date field holds (year - 2000) in its upper 5 bits and the day of
        ' year in its lower 9 bits. For example, 2010-03-01 is year 10, day 60, giving (10 <<
        ' 9) Or 60 = 5180. A 5-bit year offset tops out at 31, which is why MaxShiftDate is
        ' 2031-12-31. Day 366 still fits in 9 bits.
        Return CType(((oYearValue - 2000) << 9) Or oDayOfYearValue, UShort)

    End Function

    Protected Overloads Shared Function DecodeShiftDate(ByVal EncodedShiftDate As UShort) As DateTime

        ' The field is 14 bits, so the year offset is at most 31.
        Dim oYearValue As Integer = EncodedShiftDate >> 9
        Dim oFullYear As Integer = 2000 + oYearValue

        ' The low 9 bits hold the day of year, counted from 1, so day 1 is 1 January.
        Dim oDayOfYearValue As Integer = EncodedShiftDate And &B111111111

        ' Day 366 is valid only in leap years such as 2012. Larger day values are always
        ' rejected.
        If (oDayOfYearValue > CInt(IIf(DateTime.IsLeapYear(oFullYear), 366, 365))) Then

            Throw New EPCFieldInvalidException(EncodingScheme, "Shift Date Field", EncodedShiftDate, "Shift Date contained an unexpected year value in the encoding.")

        End If

        Dim oStartDate As DateTime = New DateTime(oFullYear, 1, 1)
        Dim oEpcShiftDate As DateTime = oStartDate.AddDays(oDayOfYearValue - 1)

        ' Year offsets 0 to 7 decode to dates before 2008 and are rejected here.
        If (oEpcShiftDate < MinShiftDate) OrElse (oEpcShiftDate > MaxShiftDate) Then

            Throw New EPCFieldOutOfRangeException(EncodingScheme, "Shift Date", EncodedShiftDate, MinShiftDate, MaxShiftDate)

        End If

        Return oEpcShiftDate

    End Function

#End Region


#Region " Constructors "

    Protected Friend Sub New(ByVal Gen2PC As UShort,
                             ByVal EPCData() As UShort)

        Dim oAFI As Byte = Functions.GetAFIFromPC(Gen2PC)
        ' FilterValueToAFI sets bit 3, so AFI &H8 to &HA means filter values 0, 1 or 2 only.
        ' The PC is checked before InitMelleLioTag, so a rejected PC never initialises the
        ' base tag.
        If oAFI < &H8 OrElse oAFI > &HA Then

            Throw New ArgumentException(String.Format("The given Gen2 AFI value {0} in PC {1} is not valid for an CALVENEX-128 tag.", oAFI, Gen2PC), "Gen2PC")

        End If

        ' The base tag is initialised with the 128-bit length, the checked PC and the EPC
        ' words.
        Me.InitMelleLioTag(NumBits, Gen2PC, EPCData)

    End Sub

#End Region


End Class
