Imports System.Text
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Linq
Imports System.Runtime.CompilerServices
Imports RenleTro.CabineTRACK.CALVENEX.MelleLio
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Utility

''' <summary>
''' CLS non-compliant class. If you want to make this class compliant then remove the members with unsigned ints (UInt16, UInt32,UInt64) in the signatures. You will be required to use Siged ints since unsigneds are not CLS compliant.
''' </summary>
''' <remarks>Use implicit Signed or Unsigned as shown in this class in order to build CLS compliant assemblies.</remarks>
<CLSCompliant(False)> _
Public Class CALVENEXBayTag
    Inherits MelleLioTag
    Implements IComparable(Of CALVENEXBayTag)
    Implements IEquatable(Of CALVENEXBayTag)

#Region "Declarations"

    ''' <summary>
    ''' CALVENEXBayTag default PC bits (0x3107: 6 words, not EPC compliant, AFI 0x07)
    ''' </summary>
    Public Const DefaultPC As UInt16 = &H3107US

    ''' <summary>
    ''' Length of CALVENEXBayTag ID field (in bits)
    ''' </summary>
    Public Const NumBits As Integer = 96

    ''' <summary>
    ''' Enumerated constants for this MelleLioEncoding
    ''' </summary>
    Public Const EncodingScheme As String = "CALVENEX-BayTag"

    ''' <summary>
    ''' Uri Tag Type string constant
    ''' </summary>
    ''' <remarks>This is part of the URI Tag prefix</remarks>
    Public Const UriTagType As String = "calvenex-baytag"

    ''' <summary>
    ''' Prefix used in RegEx pattern string
    ''' </summary>
    Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:calvenex-baytag:"

    '' Build a regular expression from the concatenation of subpattern's
    '' This subpattern is for the fields contained within the EPC
    Private Const UriRegexPatternFieldHeader As String = "(1)"                                 ' Header (8 bits) = 1
    Private Const UriRegexPatternFieldSubHeader As String = "(2)"                              ' Sub-Header (8 bits) = 2
    ''' <summary>
    ''' One character only. Regex.IsMatch is case-sensitive here, so lowercase letters never match.
    ''' </summary>
    Private Const UriRegexPatternWarehouseRef As String = "[0-9A-Z]{1}"             ' alphanumeric character
    Private Const UriRegexPatternAisleRef As String = "[0-9A-Z]{2}"               ' alphanumeric text
    Private Const UriRegexPatternBay As String = "[0-9]{1,3}"                       ' numeric text (0-127)
    Private Const UriRegexPatternShelf As String = "[0-9]{1,3}"                       ' numeric text (0-127)
    Private Const UriRegexPatternSlot As String = "[0-9]{1,4}"                       ' numeric text (0-1023)
    Private Const UriRegexPatternAntennaConfig As String = "[0-9]{1,5}"                       ' numeric text (0-65535)

    ''' <summary>
    ''' The full and short patterns switch (?i) off before this body. Only the prefix ignores case,
    ''' so lowercase warehouse or aisle letters are rejected.
    ''' </summary>
    Public Const UriRegexPatternTagBody As String = UriRegexPatternFieldHeader & "\." _
                                             & UriRegexPatternFieldSubHeader & "\." _
                                             & UriRegexPatternWarehouseRef & "\." _
                                             & UriRegexPatternAisleRef & "\." _
                                             & UriRegexPatternBay & "\." _
                                             & UriRegexPatternShelf & "\." _
                                             & UriRegexPatternSlot & "\." _
                                             & UriRegexPatternAntennaConfig

    ''' <summary>
    ''' Complete RegEx pattern string for URI optionally with prefix and tag type
    ''' </summary>
    Public Const UriRegexPatternTag As String = "^(?i)" & UriRegexPatternPrefix & "(?-i)" & UriRegexPatternTagBody & "$"

    ''' <summary>
    ''' Short RegEx pattern string for URI for just tag type
    ''' </summary>
    Public Const UriRegexPatternTagShort As String = "^(?i)" & UriTagType & ":(?-i)" & UriRegexPatternTagBody & "$"

    ''' <summary>
    ''' Minimum valid header value
    ''' </summary>
    Public Const MinHeaderValue As Byte = 1

    ''' <summary>
    ''' Maximum valid header value
    ''' </summary>
    Public Const MaxHeaderValue As Byte = 1

    ''' <summary>
    ''' Minimum valid sub-header value
    ''' </summary>
    Public Const MinSubHeaderValue As Byte = 2

    ''' <summary>
    ''' Maximum valid sub-header value
    ''' </summary>
    Public Const MaxSubHeaderValue As Byte = 2

    ''' <summary>
    ''' Minimum valid length for Warehouse reference
    ''' </summary>
    Public Const MinWarehouseRefLength As Integer = 1

    ''' <summary>
    ''' Maximum valid length for Warehouse reference
    ''' </summary>
    Public Const MaxWarehouseRefLength As Integer = 1

    ''' <summary>
    ''' Minimum valid numeric value for Warehouse reference in its encoded form as a unsigned byte
    ''' </summary>
    Public Const MinWarehouseNumericValue As Byte = 0

    ''' <summary>
    ''' Maximum valid numeric value for Warehouse reference in its encoded form as a unsigned byte
    ''' </summary>
    Public Const MaxWarehouseNumericValue As Byte = 255

    ''' <summary>
    ''' Minimum valid length for Aisle reference
    ''' </summary>
    Public Const MinAisleRefLength As Integer = 2

    ''' <summary>
    ''' Maximum valid length for Aisle reference
    ''' </summary>
    Public Const MaxAisleRefLength As Integer = 2

    ''' <summary>
    ''' Minimum valid numeric value for Aisle reference in its encoded form as a unsigned UShort
    ''' </summary>
    Public Const MinAisleNumericValue As UInt16 = &H0US

    ''' <summary>
    ''' Maximum valid numeric value for Aisle reference in its encoded form as a unsigned UShort
    ''' </summary>
    Public Const MaxAisleNumericValue As UInt16 = &HFFFFUS

    ''' <summary>
    ''' Minimum valid bay number
    ''' </summary>
    Public Const MinBay As Byte = &H0

    ''' <summary>
    ''' Maximum valid bay number
    ''' </summary>
    Public Const MaxBay As Byte = &H7F

    ''' <summary>
    ''' Minimum valid shelf number
    ''' </summary>
    Public Const MinShelf As Byte = &H0

    ''' <summary>
    ''' Maximum valid shelf number
    ''' </summary>
    Public Const MaxShelf As Byte = &H7F

    ''' <summary>
    ''' Minimum valid slot number
    ''' </summary>
    Public Const MinSlot As UInt16 = &H0US

    ''' <summary>
    ''' Maximum valid slot number
    ''' </summary>
    Public Const MaxSlot As UInt16 = &H3FFUS

    ''' <summary>
    ''' Minimum valid anntenna configuration 
    ''' </summary>
    Public Const MinAntennaConfig As UInt16 = &H0US

    ''' <summary>
    ''' Maximum valid anntenna configuration 
    ''' </summary>
    Public Const MaxAntennaConfig As UInt16 = &HFFFFUS

#End Region

#Region "Constructors"

    Public Sub New(ByVal Warehouse As String, ByVal Aisle As String, ByVal Bay As Byte, ByVal Shelf As Byte, ByVal Slot As UInt16, ByVal AntennaConfig As UInt16)
        ' The 7, 1 and 2 equal the AFI that IsValidGen2PC and the PC-word constructor demand, and
        ' the header and sub-header that IsValid demands. Change them together or new tags stop
        ' validating.
        MyBase.New(NumBits, CByte(7), CByte(1), CByte(2))
        ' Each setter writes its own bit range, so the order does not matter. An invalid warehouse
        ' or aisle throws EPCFieldInvalidException from its encoder, so no tag is returned.
        Me.Warehouse = Warehouse
        Me.Aisle = Aisle
        ' Bay and Shelf take a Byte but their fields hold 7 bits (0-127). Slot holds 10 bits
        ' (0-1023).
        Me.Bay = Bay
        Me.Shelf = Shelf
        Me.Slot = Slot
        Me.AntennaConfig = AntennaConfig
    End Sub

#End Region

#Region "Properties"

    ''' <summary>
    ''' Layout, high bit to low: header 95-88, sub-header 87-80, warehouse 79-72, aisle 71-56, bay
    ''' 55-49, shelf 48-42, slot 41-32, antenna 31-16, reserved 15-0.
    ''' </summary>
    Public Property Warehouse() As String
        Get
            ' DecodeWarehouse throws when the stored byte is not 0-9 or A-Z.
            Return Me.GetEPCField("Warehouse", &H4FL, &H48L, New EPCEncoding.NumericDecoderDelegate(AddressOf DecodeWarehouse))
        End Get
        Set(ByVal value As String)
            Me.SetEPCField("Warehouse", &H4FL, &H48L, New EPCEncoding.NumericEncoderDelegate(AddressOf EncodeWarehouse), value)
        End Set
    End Property

    Public Property Aisle() As String
        Get
            ' DecodeAisle throws unless both stored bytes are 0-9 or A-Z.
            Return Me.GetEPCField("Aisle", &H47L, &H38L, New EPCEncoding.NumericDecoderDelegate(AddressOf DecodeAisle))
        End Get
        Set(ByVal value As String)
            Me.SetEPCField("Aisle", &H47L, &H38L, New EPCEncoding.NumericEncoderDelegate(AddressOf EncodeAisle), value)
        End Set
    End Property

    Public Property Bay() As Byte
        Get
            Return CByte(Me.GetEPCField("Bay", &H37L, &H31L, MinBay, MaxBay))
        End Get
        Set(ByVal value As Byte)
            Me.SetEPCField("Bay", &H37L, &H31L, MinBay, MaxBay, value)
        End Set
    End Property

    ''' <summary>
    ''' Example: warehouse "A", aisle "B7", bay 5 gives "AB705". Bay 100-127 adds a third digit, so
    ''' the length is not fixed.
    ''' </summary>
    Public ReadOnly Property SectionId() As String
        Get
            ' Utility function combines Warehouse, Aisle and Bay as string data specific to this tag type
            Return Me.Warehouse + Me.Aisle + Me.Bay.ToString("d2")
        End Get
    End Property

    Public Property Shelf() As Byte
        Get
            Return CByte(Me.GetEPCField("Shelf", &H30L, &H2AL, MinShelf, MaxShelf))
        End Get
        Set(ByVal value As Byte)
            Me.SetEPCField("Shelf", &H30L, &H2AL, MinShelf, MaxShelf, value)
        End Set
    End Property

    Public Property Slot() As UInt16
        Get
            Return CUShort(Me.GetEPCField("Slot", &H29L, &H20L, MinSlot, MaxSlot))
        End Get
        Set(ByVal value As UInt16)
            Me.SetEPCField("Slot", &H29L, &H20L, MinSlot, MaxSlot, value)
        End Set
    End Property

    Public Property AntennaConfig() As UInt16
        Get
            Return CUShort(Me.GetEPCField("Antenna", &H1FL, &H10L, MinAntennaConfig, MaxAntennaConfig))
        End Get
        Set(ByVal value As UInt16)
            Me.SetEPCField("Antenna", &H1FL, &H10L, MinAntennaConfig, MaxAntennaConfig, value)
        End Set
    End Property

    ''' <summary>
    ''' This returns the canonical EPC URI encoding
    ''' </summary>
    Public Overrides Function GetEncodingString() As String
        ' The prefix is repeated literally here and in UriRegexPatternPrefix. Keep the two in step
        ' or ParseTagEncodingURI will reject this output.
        Return [String].Format("urn:mellelio:tag:calvenex-baytag:{0}.{1}.{2}.{3}.{4}.{5}.{6}.{7}", Me.Header, Me.SubHeader, Me.Warehouse, Me.Aisle, Me.Bay, Me.Shelf, Me.Slot, Me.AntennaConfig)
    End Function

#End Region

#Region "Operations"

    ''' <summary>
    ''' Any object that is not a MelleLioTag reaches Compare as Nothing.
    ''' </summary>
    Public Function CompareTo(ByVal obj As Object) As Integer
        Return Compare(Me, TryCast(obj, MelleLioTag))
    End Function

    Public Function CompareTo(ByVal other As CALVENEXBayTag) As Integer Implements IComparable(Of CALVENEXBayTag).CompareTo
        Return Compare(Me, other)
    End Function

    ''' <summary>
    ''' Equality compares all 96 bits, so the reserved bits count as well as the named fields.
    ''' </summary>
    Public Overloads Function Equals(ByVal other As CALVENEXBayTag) As Boolean Implements IEquatable(Of CALVENEXBayTag).Equals
        Return (Compare(Me, other) = 0)
    End Function

    ''' <summary>
    ''' Compares two MelleLioTag references together treated as unsigned 96-bit numbers.
    ''' </summary>
    ''' <param name="v1">First value to be compared</param>
    ''' <param name="v2">Second value to be compared</param>
    ''' <returns>-1 if v1 less than v2, zero if equal, 1 if v1 greater than v2</returns>
    Public Shadows Shared Function Compare(ByVal v1 As MelleLioTag, ByVal v2 As MelleLioTag) As Integer
        ' Treated as one 96-bit number, tags sort by header, then warehouse, aisle, bay, shelf,
        ' slot and antenna, because those fields run from the high bits down.
        Return EPCMemory.Compare(v1, v2)
    End Function

    ''' <summary>
    ''' Checks validity of fields within CALVENEXBayTag witout return the reason for 
    ''' failure. Use TryConvertBytes to determine if convertible and IsValid to 
    ''' test for valid settings of fields within the MelleLioTag.
    ''' </summary>
    ''' <returns>True if all fields are within valid ranges</returns>
    Public Function IsValid() As Boolean
        ' Stops at the first failing field. Later checks are skipped once isOK is False.
        Dim isOK As Boolean

        isOK = True
        ' Check fixed header
        isOK = Me.IsEPCFieldInRange("Header", &H5FL, &H58L, MinHeaderValue, MaxHeaderValue)
        ' Check fixed sub-header
        If (isOK = True) Then
            isOK = Me.IsEPCFieldInRange("Sub-Header", &H57L, &H50L, MinSubHeaderValue, MaxSubHeaderValue)
        End If
        ' Check fields from Warehouse to AntennaConfig are OK
        If (isOK = True) Then
            ' Raw field values go to IsWarehouseValid and IsAisleValid instead of the properties.
            ' The property decoders throw on bad bytes, while these return False.
            isOK = CALVENEXBayTag.IsWarehouseValid(Me.GetEPCField("Warehouse", &H4FL, &H48L))
        End If
        If (isOK = True) Then
            isOK = CALVENEXBayTag.IsAisleValid(Me.GetEPCField("Aisle", &H47L, &H38L))
        End If
        If (isOK = True) Then
            isOK = Me.IsEPCFieldInRange("Bay", &H37L, &H31L, MinBay, MaxBay)
        End If
        If (isOK = True) Then
            isOK = Me.IsEPCFieldInRange("Shelf", &H30L, &H2AL, MinShelf, MaxShelf)
        End If
        If (isOK = True) Then
            isOK = Me.IsEPCFieldInRange("Slot", &H29L, &H20L, MinSlot, MaxSlot)
        End If
        If (isOK = True) Then
            isOK = Me.IsEPCFieldInRange("Antenna", &H1FL, &H10L, MinAntennaConfig, MaxAntennaConfig)
        End If
        If (isOK = True) Then
            ' The low 16 bits are reserved and must be all zero for the tag to be valid.
            isOK = Me.IsEPCFieldInRange("Reserved", &HFL, &H0L, 0UL, 0UL)
        End If
        Return isOK
    End Function

    ''' <summary>
    ''' Converts byte array to CALVENEXBayTag or returns null.
    ''' Fails to convert if length and/or contents violate specification.
    ''' </summary>
    ''' <param name="Data">Byte array to be converted to CALVENEXBayTag</param>
    ''' <returns>CALVENEXBayTag or null if byte array is not convertible without any loss of information</returns>
    Public Shared Function TryConvertTagDataToCALVENEXBayTag(ByVal Data As UInt16()) As CALVENEXBayTag
        ' Expects the PC word followed by six EPC words.

        ' Check for valid conversion arguments
        If (Data Is Nothing) Then Return Nothing
        ' Check for valid actual parameters length
        ' Extract Gen2PC and EPCData encodings from Data byte array
        ' Check for valid actual parameter length
        If (Data.Length <> 6 + 1) Then Return Nothing
        ' Attempt conversion frpm Gen2PC and EPCData encodings
        Return TryConvertTagDataToCALVENEXBayTag(Data(0), ArrayEx.GetSubset(Data, 1, 6))
    End Function

    ''' <summary>
    ''' Converts PC and ID bits as ORed UInt16 into CALVENEXBayTag.
    ''' Fails to convert if length and/or contents violate specification.
    ''' </summary>
    ''' <param name="Gen2PC">Bits in first word of encoding defines length and EPC compliance</param>
    ''' <param name="EPCData">Decoded (unscrambled) EPC codes</param>
    ''' <returns>CALVENEXBayTag or null if byte array is not convertible without any loss of information</returns>
    ''' <remarks>
    ''' Object EPCData may contain fewer than the maximum required UInt16's. Pad the EPCData with 0x0000.
    ''' </remarks>
    Public Shared Function TryConvertTagDataToCALVENEXBayTag(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As CALVENEXBayTag
        ' Check for valid conversion arguments
        If (EPCData Is Nothing) Then Return Nothing
        ' Check for valid actual parameters length
        '  96's Gen2PC, EPCData and Reserved portion encodings from Data byte array
        ' Check for valid actual parameter length
        ' Exactly six words (6 × 16 = 96 bits). Any other length gives Nothing.
        If (EPCData.Length <> 6) Then Return Nothing
        ' TryCast gives Nothing when the registered factories parse the data as a different tag
        ' type, even if that tag is valid.
        Return TryCast(TryConvertTagDataToEPCEncoding(Gen2PC, EPCData), CALVENEXBayTag)
    End Function

    ''' <summary>
    ''' Converts raw URI string encoding into CALVENEXBayTag. Fails to convert if invalid
    ''' converted format and\or contents violate specification.
    ''' </summary>
    ''' <param name="RawURI">MelleLio URI raw string encoding to convert</param>
    ''' <returns>CALVENEXBayTag or null if URI string is not convertible without any loss of information</returns>
    ''' <remarks>
    ''' Test the return value for null and output value whether the conversion
    ''' is successful. A null value returned if the tag is out of valid range
    ''' specification.
    ''' </remarks>
    Public Shared Function TryConvertRawURItoCALVENEXBayTag(ByVal RawURI As String) As CALVENEXBayTag
        ' Nothing or an empty string returns early without reaching the factory parser.
        If (String.IsNullOrEmpty(RawURI)) Then Return Nothing
        Return TryCast(TryConvertRawURIToEPCEncoding(RawURI), CALVENEXBayTag)
    End Function

    ''' <summary>
    ''' Converts uppercase Hex string of ASCII-encoded digits into CALVENEXBayTag. Fails to 
    ''' convert if Hex string is invalid format and\or contents violate specification.
    ''' </summary>
    ''' <param name="HexString">Hex string to be converted to CALVENEXBayTag</param>
    ''' <returns>CALVENEXBayTag or null if Hex string is not convertible without any loss of information</returns>
    ''' <remarks>
    ''' Test the return value for null and output value whether the conversion
    ''' is successful. A null value returned if the tag is out of valid range
    ''' specification.
    ''' </remarks>
    Public Shared Function TryConvertTagHexToCALVENEXBayTag(ByVal HexString As String) As CALVENEXBayTag
        ' Nothing or an empty string returns early without reaching the factory parser.
        If (String.IsNullOrEmpty(HexString)) Then Return Nothing
        Return TryCast(TryConvertTagHexToEPCEncoding(HexString), CALVENEXBayTag)
    End Function

    ''' <summary>
    ''' Converts PC and ID bits as ORed UInt16 into CALVENEXBayTag.
    ''' Fails to convert if length and/or contents violate specification.
    ''' </summary>
    ''' <param name="Gen2PC">Bits in first word of encoding defines length and EPC compliance</param>
    ''' <param name="EPCData">Decoded (unscrambled) EPC codes</param>
    ''' <returns>CALVENEXBayTag or null if byte array is not convertible without any loss of information</returns>
    ''' <remarks>
    ''' Object EPCData may contain fewer than the maximum required UInt16's.
    ''' </remarks>
    Public Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UInt16, ByVal EPCData As UInt16()) As EPCEncoding
        Dim TagHex As String

        ' Format TagHex as a string of Hex digits with all characters found in the string buffer
        Try
            ' Example: PC 0x3107 becomes "3107", then ByteBase16Prefix, then 24 lowercase hex
            ' digits from the six EPC words.
            TagHex = Gen2PC.ToString("x4") & EPCEncoding.ByteBase16Prefix & ArrayEx.AsString(EPCData, "x4", "") ' Convert to Hex string
            ' Starts as Nothing, so a failed parse that leaves it untouched returns Nothing.
            Dim epc As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseHex(TagHex, epc)
            Return epc
        Catch
            ' Any exception during formatting or parsing is turned into Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts Hex digits string into EPCEncoding. Fails to 
    ''' convert if Hex string is invalid format and\or contents violate specification.
    ''' </summary>
    ''' <returns>EPCEncoding encoding or null if Hex string is not convertible without any loss of information</returns>
    ''' <remarks>
    ''' Test the return value for null and output value whether the conversion
    ''' is successful. A null value returned if the tag is out of valid range
    ''' specification.
    ''' </remarks>
    Public Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
        Try
            Dim epc As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseHex(TagHex, epc)
            Return epc
        Catch ex As Exception
            ' Any exception from the factory parser is turned into Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Converts the URI string to EPCEncoding.
    ''' </summary>
    ''' <returns>CALVENEXBayTag or null if byte array is not convertible without any loss of information</returns>
    ''' <remarks>
    ''' Test the return value for null and output value whether the conversion
    ''' is successful. A null value returned if the tag is out of valid range
    ''' specification.
    ''' </remarks>
    Public Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
        Try
            Dim epc As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseRawUri(RawURI, epc)
            Return epc
        Catch ex As Exception
            ' Any exception from the factory parser is turned into Nothing.
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates a CALVENEXBayTag from components contained in parts of regular expression.
    ''' </summary>
    ''' <param name="Uri">string to be parsed for encoding components</param>
    ''' <returns>CALVENEXBayTag containing URI specified encoding</returns>
    ''' <exception cref="RenleTro.RFID.EPCglobal.TDS.EPCUriInvalidException">Invalid URI string</exception> 
    Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As CALVENEXBayTag
        If (Regex.IsMatch(Uri, UriRegexPatternTagShort)) Then
            Uri = UriMelleLioTagTypePrefix + Uri
        End If
        If (Regex.Match(Uri, UriRegexPatternTag).Success) Then
            ' Splitting "urn:mellelio:tag:calvenex-baytag:<body>" on ':' puts the body at index 4.
            ' The body itself contains no ':'.
            Dim fields As String() = Uri.Split(":"c)(4).Split("."c)
            ' The pattern admits only digits here, so the conversions cannot fail on format. A value
            ' past its field's range throws, here or in the constructor.
            Dim header As Byte = CByte(fields(0))
            ' Header and sub-header are not passed on. The pattern already pins them to 1 and 2,
            ' which the constructor writes itself.
            Dim subHeader As Byte = CByte(fields(1))
            Dim warehouseRef As String = fields(2)
            Dim aisleRef As String = fields(3)
            ' Holds the bay number, the fifth field of the body.
            Dim bay As Byte = CByte(fields(4))
            Dim shelf As Byte = CByte(fields(5))
            Dim slot As UInt16 = CUShort(fields(6))
            Dim antennaConfig As UInt16 = CUShort(fields(7))

            Try
                Return New CALVENEXBayTag(warehouseRef, aisleRef, bay, shelf, slot, antennaConfig)
            Catch ex As Exception
                Throw ex
            End Try
        Else
            ' A URI matching neither form throws rather than returning Nothing.
            Throw New EPCUriInvalidException(EncodingScheme, Uri)
        End If
    End Function

    ''' <summary>
    ''' Converts the URI string to EPCEncoding.
    ''' </summary>
    ''' <returns>CALVENEXBayTag or null if byte array is not convertible without any loss of information</returns>
    ''' <remarks>
    ''' Test the return value for null and output value whether the conversion
    ''' is successful. A null value returned if the tag is out of valid range
    ''' specification.
    ''' </remarks>
    Public Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As CALVENEXBayTag) As Boolean
        ' Any exception gives False. A Nothing string also ends here, because Regex.IsMatch throws
        ' ArgumentNullException for it.
        Try
            Tag = ParseTagEncodingURI(Str)
            Return True
        Catch
            Tag = Nothing
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Determine if specified Gen2PC value is OK for this EPC type
    ''' </summary>
    ''' <param name="Gen2PC">Gen2 PC word from start of TID memory</param>
    ''' <returns>True if this EPC type is valid for this PC word value</returns>
    Public Shared Function IsValidGen2PC(ByVal Gen2PC As UInt16) As Boolean
        ' Gen2PC code is valid if NumBits and AFI match
        If (Functions.GetNumWordsFromPC(Gen2PC) <> Functions.WordsForNumBits(NumBits)) Then Return False
        ' Needs a length field of 6 words (96 / 16), the toggle bit set so the low byte is an AFI,
        ' and AFI 7. DefaultPC 0x3107 passes all three.
        If (Functions.GetNSIToggleBitFromPC(Gen2PC) = False) Then Return False
        Return (Functions.GetAFIFromPC(Gen2PC) = 7)
    End Function

#End Region

#Region "Inherited Properties"

    ''' <summary>
    ''' EPCEncodingScheme enumerated constant 
    ''' </summary>
    Protected Overrides ReadOnly Property _EncodingScheme() As String
        Get
            Return CALVENEXBayTag.EncodingScheme
        End Get
    End Property

    ''' <summary>
    ''' Uri Tag Type string constant
    ''' </summary>
    ''' <remarks>This is part of the URI Tag prefix</remarks>
    Protected Overrides ReadOnly Property _UriTagType() As String
        Get
            Return UriTagType
        End Get
    End Property

#End Region

#Region "Encode/Decode Warehouse"
    ''' <summary>
    ''' Non-throwing twin of DecodeWarehouse. Keep the two checks identical.
    ''' </summary>
    Protected Shared Function IsWarehouseValid(ByVal EncodedWarehouse As UInt64) As Boolean
        Dim isValid As Boolean = True
        Dim bytewriter As New ByteWriter()
        ' Format one full byte and convert it to text 0-9 and A-Z
        bytewriter.Write(CByte(EncodedWarehouse And &HFFUL))
        ' NUL is removed after Trim because Trim does not treat U+0000 as white space. Bytes 0x00
        ' and 0x20 end empty and fail. Lowercase 0x61 fails. Bytes from 0x80 up decode to U+FFFD
        ' and fail.
        If (Not Regex.IsMatch(Encoding.UTF8.GetString(bytewriter.Data, 0, bytewriter.Data.Length).Trim().Replace(ChrW(0), ""), UriRegexPatternWarehouseRef)) Then
            isValid = False
        End If
        Return isValid
    End Function

    Protected Shared Function EncodeWarehouse(ByVal Warehouse As String) As Byte
        ' Length is checked before the pattern because the pattern is not anchored. With exactly
        ' one character it must match the whole string.
        If (Warehouse.Length < CALVENEXBayTag.MinWarehouseRefLength) Then Throw New EPCFieldInvalidException(EncodingScheme, "Warehouse", Warehouse, CommonResources.TooShort)
        If (Warehouse.Length > MaxWarehouseRefLength) Then Throw New EPCFieldInvalidException(EncodingScheme, "Warehouse", Warehouse, CommonResources.TooLong)
        If (Not Regex.IsMatch(Warehouse, UriRegexPatternWarehouseRef)) Then Throw New EPCFieldInvalidException(EncodingScheme, "Warehouse", Warehouse, ExceptionResources.InvalidCharacters)

        ' ASCII and the UTF-8 used when decoding agree on 0-9 and A-Z. Example: "A" is stored as
        ' 0x41.
        Dim TextBytes As Byte() = Encoding.ASCII.GetBytes(Warehouse)
        Return CType(New ByteReader(TextBytes), BinaryReader).ReadByte()
    End Function

    Protected Shared Function DecodeWarehouse(ByVal EncodedWarehouse As UInt64) As String
        Dim Text As String
        Dim bytewriter As New ByteWriter()
        ' Format one full byte and convert it to text 0-9 and A-Z
        bytewriter.Write(CByte(EncodedWarehouse And &HFFUL))
        Text = Encoding.UTF8.GetString(bytewriter.Data, 0, bytewriter.Data.Length).Trim().Replace(ChrW(&H0), "")

            If (Not Regex.IsMatch(Text, UriRegexPatternWarehouseRef)) Then Throw New EPCFieldInvalidException(EncodingScheme, NameOf(EncodedWarehouse), EncodedWarehouse, ExceptionResources.InvalidCharacterRange)

            Return Text
    End Function

#End Region

#Region "Encode/Decode Aisle"
    ''' <summary>
    ''' Non-throwing twin of DecodeAisle. Keep the two checks identical.
    ''' </summary>
    Protected Shared Function IsAisleValid(ByVal EncodedAisle As UInt64) As Boolean
        Dim isValid As Boolean = True
        Dim bytewriter As New ByteWriter()
        ' Format two full bytes (at most) and convert them to text 0-9 and A-Z
        bytewriter.Write(CUShort(EncodedAisle And &HFFFFUL))
        ' A zero in either byte leaves one character after NUL removal, so the two-character
        ' pattern rejects it.
        If (Not Regex.IsMatch(Encoding.UTF8.GetString(bytewriter.Data, 0, bytewriter.Data.Length).Trim().Replace(ChrW(0), ""), UriRegexPatternAisleRef)) Then
            isValid = False
        End If
        Return isValid
    End Function

    Protected Shared Function EncodeAisle(ByVal Aisle As String) As UInt16
        ' Length is checked before the pattern because the pattern is not anchored. With exactly
        ' two characters it must match the whole string.
        If (Aisle.Length < CALVENEXBayTag.MinAisleRefLength) Then Throw New EPCFieldInvalidException(EncodingScheme, "Aisle", Aisle, CommonResources.TooShort)
        If (Aisle.Length > MaxAisleRefLength) Then Throw New EPCFieldInvalidException(EncodingScheme, "Aisle", Aisle, CommonResources.TooLong)
        If (Not Regex.IsMatch(Aisle, UriRegexPatternAisleRef)) Then Throw New EPCFieldInvalidException(EncodingScheme, "Aisle", Aisle, ExceptionResources.InvalidCharacters)

        Dim TextBytes As Byte() = Encoding.ASCII.GetBytes(Aisle)
        ' The two ASCII bytes become one 16-bit value. Example: "B7" is bytes 0x42 and 0x37.
        Return New ByteReader(TextBytes).ReadUInt16()
    End Function

    Protected Shared Function DecodeAisle(ByVal EncodedAisle As UInt64) As String
        Dim Text As String
        Dim bytewriter As New ByteWriter()
        ' Format two full bytes (at most) and convert them to text 0-9 and A-Z
        bytewriter.Write(CUShort(EncodedAisle And &HFFFFUL))
        Text = Encoding.UTF8.GetString(bytewriter.Data, 0, bytewriter.Data.Length).Trim().Replace(ChrW(&H0), "")

        If (Not Regex.IsMatch(Text, UriRegexPatternAisleRef)) Then Throw New EPCFieldInvalidException(EncodingScheme, NameOf(EncodedAisle), EncodedAisle, ExceptionResources.InvalidCharacterRange)

        Return Text
    End Function

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Only the AFI is checked here. Length, the toggle bit and field ranges are left to
    ''' IsValidGen2PC and IsValid.
    ''' </summary>
    Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData As UShort())
        Dim afi As Byte

        ' Test for correct AFI
        afi = Functions.GetAFIFromPC(Gen2PC)
        If (afi <> 7) Then
            ' A PC word with any AFI other than 7 throws ArgumentException naming Gen2PC.
            Throw New ArgumentException([String].Format(ExceptionResources.CalvenexTagAFIMismatchCALVENEX_BAYTAG, Gen2PC, afi), NameOf(Gen2PC))
        End If
        InitMelleLioTag(NumBits, Gen2PC, EPCData)
    End Sub

#End Region

End Class
