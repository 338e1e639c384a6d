Imports System.Text
Imports System.Text.RegularExpressions
Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.CabineTRACK.CALVENEX.MelleLio
Imports RenleTro.Utility

''' <summary>
''' Represents an CALVENEX tag with class identifier of 1,0 (Header,SubHeader) i.e. CALVENEX-Placard encoding.
''' </summary>
<CLSCompliant(False)> _
Public Class CALVENEXPlacard
    Inherits MelleLioTag
    Implements IComparable(Of CALVENEXPlacard)
    Implements IEquatable(Of CALVENEXPlacard)

#Region " Public Constants "

    ''' <summary>
    ''' The default Gen2 P/C value to use when encoding this type of tag.
    ''' </summary>
    Public Const DefaultPC As UShort = &H3107

    ''' <summary>
    ''' The total number of bits that this type of tag encodes on a physical RFID tag.  As of this writing, this
    ''' type of tag utilizes 96 bits, or 6 16-bit words of tag memory.
    ''' </summary>
    Public Const NumBits As Integer = 96

    ''' <summary>
    ''' A partial string which defines how this type of tag should be formatted to fit into a URI.  This is essentially
    ''' the Tag URI without the tag body portion.
    ''' </summary>
    Public Const EncodingScheme As String = "CALVENEX-Placard"

    ''' <summary>
    ''' Indicates what type of identifier this type of tag uses to describe itself in its Tag URI.
    ''' </summary>
    Public Const UriTagType As String = "calvenex-placard"


#Region " ID Values "

    ''' <summary>
    ''' The prefix for every CALVENEXPlacard Tag URI.
    ''' </summary>
    Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:" & UriTagType & ":"

    ''' <summary>
    ''' The portion of the encoding that includes the header values.
    ''' </summary>
    Private Const UriRegexPatternTagClassHeader As String = "(1)"

    ''' <summary>
    ''' The portion of the encoding that includes the sub-header values.
    ''' </summary>
    Private Const UriRegexPatternTagClassSubHeader As String = "(0)"

    ''' <summary>
    ''' The portion of the encoding that includes the color code reference.
    ''' </summary>
    Private Const UriRegexPatternTagDisplayTextCode As String = "[0-9A-Z]{1,4}"

    ''' <summary>
    ''' The portion of the URI string that identifies which Tag Encoding Class the TAG_DISPLAY_TEXT_CODE fields
    ''' represents.
    ''' </summary>
    Public Const UriRegexPatternTagBody As String = UriRegexPatternTagClassHeader & "\." & UriRegexPatternTagClassSubHeader & "\." & UriRegexPatternTagDisplayTextCode

    ''' <summary>
    ''' The string type to provide to System.Text.RegularExpressions.Regex constructor for matching a fully-qualified Tag URI.
    ''' </summary>
    Public Const UriRegexPatternTag As String = "^(?i)" & UriRegexPatternPrefix & "(?-i)" & UriRegexPatternTagBody & "$"

    ''' <summary>
    ''' The string type to provide to System.Text.RegularExpressions.Regex constructor for matching a short (no prefix) Tag URI.
    ''' </summary>
    Public Const UriRegexPatternTagShort As String = "^(?i)" & UriTagType & ":(?-i)" & UriRegexPatternTagBody & "$"

    ''' <summary>
    ''' The Tag URI of this tag from Header, SubHeader and the color code, as UriRegexPatternTag reads it.
    ''' </summary>
    Private Const UriTagBodyStringFormat As String = UriRegexPatternPrefix & "{0}.{1}.{2}"

    ''' <summary>
    ''' The separator between the PC hex and the EPC hex in the text handed to EPCEncodingFactory.TryParseHex.
    ''' </summary>
    Private Const PCHexSeparator As String = "-"


#Region " Header Field Ranges "

    ''' <summary>
    ''' The minimum value that can be assigned to the Header (Class Identifier) field of this type of tag.
    ''' </summary>
    Public Const MinHeaderValue As Byte = 1

    ''' <summary>
    ''' The maximum value that can be assigned to the Header (Class Identifier) field of this type of tag.
    ''' </summary>
    Public Const MaxHeaderValue As Byte = 1

    ''' <summary>
    ''' The minimum value that can be assigned to the SubHeader (Class Identifier) field of this type of tag.
    ''' </summary>
    Public Const MinSubHeaderValue As Byte = 0

    ''' <summary>
    ''' The maximum value that can be assigned to the SubHeader (Class Identifier) field of this type of tag.
    ''' </summary>
    Public Const MaxSubHeaderValue As Byte = 0

#End Region 'Header Field Ranges


#Region " TAG_COLOR_CODE Ranges "

    ''' <summary>
    ''' The minimum length of the TAG_COLOR_CODE refrence in characters.
    ''' </summary>
    Public Const MinColorCodeRefLength As Integer = 1

    ''' <summary>
    ''' The maximum length of the TAG_COLOR_CODE reference in characters.
    ''' </summary>
    Public Const MaxColorCodeRefLength As Integer = 4

    ''' <summary>
    ''' The minimum numeric value that can be encoded in the TAG_COLOR_CODE field.
    ''' </summary>
    Public Const MinColorCodeNumericValue As UInteger = 0UI

    ''' <summary>
    ''' The maximum numeric value that can be encoded in the TAG_COLOR_CODE field.
    ''' </summary>
    Public Const MaxColorCodeNumericValue As UInteger = 4294967295UI

#End Region 'TAG_COLOR_CODE Ranges

#End Region 'ID Values

#End Region 'Public Constants

#Region " Constructors "

    ''' <summary>
    ''' Creates a new CALVENEXPlacard tag with the given color code.
    ''' </summary>
    ''' <param name="ColorCode">The color code reference (1 to 4 characters).</param>
    Public Sub New(ByVal ColorCode As String)
        ' AFI 7, header 1 and sub-header 0 must agree with IsValidGen2PC,
        ' CALVENEXPlacardFactory.IsValidAFI and IsValid. Otherwise a tag built here will not be
        ' accepted when read back. Header 1 and sub-header 0 make word 0 equal to &H0100.
        MyBase.New(NumBits, 7, 1, 0)
        ' This is set after the base call because the property writes into the EPC words that
        ' call allocates. An invalid code throws EPCFieldInvalidException from
        ' EncodeColorCode.
        Me.ColorCode = ColorCode
    End Sub

    ''' <summary>
    ''' Creates a new CALVENEXPlacard tag from the Gen2 PC word and the EPC data words.
    ''' </summary>
    ''' <param name="Gen2PC">The ISO 18000-6C Gen2 PC Word for this transponder.</param>
    ''' <param name="EPCData">Following words which constitute the EPC portion of the RFID transponder tag memory.</param>
    Protected Friend Sub New(ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
        ' Only the AFI is checked here. Header, sub-header, color code and reserved bits are
        ' checked by IsValid, which CALVENEXPlacardFactory.Create calls after construction.
        Dim AFI As Byte = Functions.GetAFIFromPC(Gen2PC)
        If AFI <> 7 Then
            Throw New ArgumentException(String.Format("The Gen2 PC value {0} has AFI {1}, which is not valid for this tag type.", Gen2PC, AFI), "Gen2PC")
        End If
        InitMelleLioTag(NumBits, Gen2PC, EPCData)
    End Sub

#End Region 'Constructors

#Region " CALVENEXPlacard Specific "

#Region " Field TAG_COLOR "
    ''' <summary>
    ''' Gets or sets the value of the TAG_DISPLAY_TEXT_CODE field of the tag data as a string.
    ''' </summary>
    ''' <value>One to four characters.</value>
    ''' <returns>One to four characters.</returns>
    ''' <exception cref="EPCFieldInvalidException">If the value contained in the tag is invalid.</exception>
    Public Property ColorCode() As String
        Get
            ' The 96 bits are laid out as header 95-88, sub-header 87-80, color code 79-48 and
            ' reserved 47-0. The color code's 32 bits hold four one-byte characters.
            Return GetEPCField("TAG_DISPLAY_TEXT_CODE", 79, 48, AddressOf DecodeColorCode)
        End Get
        Set(ByVal value As String)
            ' This must use the same bit range as the getter, or a written code will not read
            ' back.
            SetEPCField("TAG_DISPLAY_TEXT_CODE", 79, 48, AddressOf EncodeColorCode, value)
        End Set
    End Property

    ''' <summary>
    ''' Determines if the header, sub-header, color code and reserved fields of this tag hold valid values.
    ''' </summary>
    ''' <returns>True if all fields are valid.</returns>
    Public Function IsValid() As Boolean
        Dim Result As Boolean = False
        ' Each check runs only if the previous one passed, so the first bad field decides the
        ' result.
        Result = IsEPCFieldInRange("HEADER", 95, 88, MinHeaderValue, MaxHeaderValue)
        If Result Then
            Result = IsEPCFieldInRange("SUB_HEADER", 87, 80, MinSubHeaderValue, MaxSubHeaderValue)
        End If
        If Result Then
            ' This reads the raw field rather than ColorCode because DecodeColorCode throws on
            ' a bad value, while IsValid must return False instead.
            Result = IsColorCodeValid(GetEPCField("TAG_DISPLAY_TEXT_CODE", 79, 48))
        End If
        If Result Then
            ' All 48 low bits must be zero.
            Result = IsEPCFieldInRange("RESERVED", 47, 0, 0UL, 0UL)
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Determines if an encoded color code decodes to a valid color code reference.
    ''' </summary>
    ''' <param name="EncodedColorCode">The encoded field value.</param>
    ''' <returns>True if valid.</returns>
    Protected Shared Function IsColorCodeValid(ByVal EncodedColorCode As ULong) As Boolean
        Dim Writer As New ByteWriter()
        ' Only the low 32 bits of the field hold the code. The bytes must come out in the
        ' order ByteReader.ReadUInt32 consumed them in EncodeColorCode, or the characters come
        ' back reordered.
        Writer.Write(CUInt(EncodedColorCode And &HFFFFFFFFUL))
        ' Trim drops the space padding that EncodeColorCode adds, and Replace drops zero
        ' bytes, so "RED " is checked as "RED".
        Return Regex.IsMatch(Encoding.UTF8.GetString(Writer.Data, 0, Writer.Data.Length).Trim().Replace(vbNullChar, ""), "^" & UriRegexPatternTagDisplayTextCode & "$")
    End Function

    ''' <summary>
    ''' Encodes a color code reference into its numeric field value.
    ''' </summary>
    ''' <param name="ColorCode">The color code reference (1 to 4 characters).</param>
    ''' <returns>The encoded field value.</returns>
    ''' <exception cref="EPCFieldInvalidException">If the color code is not valid.</exception>
    Protected Shared Function EncodeColorCode(ByVal ColorCode As String) As UInteger
        ' Length is checked separately because the 32-bit field has room for at most four
        ' one-byte characters.
        If ColorCode.Length < MinColorCodeRefLength Then
            Throw New EPCFieldInvalidException(EncodingScheme, "TAG_DISPLAY_TEXT_CODE", ColorCode, "The color code must have at least 1 character.")
        End If
        If ColorCode.Length > MaxColorCodeRefLength Then
            Throw New EPCFieldInvalidException(EncodingScheme, "TAG_DISPLAY_TEXT_CODE", ColorCode, "The color code cannot exceed 4 characters.")
        End If
        If Not Regex.IsMatch(ColorCode, "^" & UriRegexPatternTagDisplayTextCode & "$") Then
            Throw New EPCFieldInvalidException(EncodingScheme, "TAG_DISPLAY_TEXT_CODE", ColorCode, "The color code has invalid character(s).")
        End If

        ' Padding to four characters gives ReadUInt32 exactly four bytes, and ASCII gives one
        ' byte per character. For example, "RED" becomes the bytes &H52 &H45 &H44 &H20 read as
        ' one UInt32, and DecodeColorCode trims the space back off.
        Dim Bytes() As Byte = Encoding.ASCII.GetBytes(ColorCode.PadRight(4, " "c))
        Return New ByteReader(Bytes).ReadUInt32()
    End Function

    ''' <summary>
    ''' Decodes a numeric field value into a color code reference.
    ''' </summary>
    ''' <param name="EncodedColorCode">The encoded field value.</param>
    ''' <returns>The color code reference.</returns>
    ''' <exception cref="EPCFieldInvalidException">If the decoded color code is not valid.</exception>
    Protected Shared Function DecodeColorCode(ByVal EncodedColorCode As ULong) As String
        Dim Writer As New ByteWriter()
        Writer.Write(CUInt(EncodedColorCode And &HFFFFFFFFUL))
        ' ASCII bytes read the same under UTF8, so this reverses the ASCII encoding used in
        ' EncodeColorCode. An all-zero field decodes to an empty string and fails the check
        ' below.
        Dim Code As String = Encoding.UTF8.GetString(Writer.Data, 0, Writer.Data.Length).Trim().Replace(vbNullChar, "")
        If Not Regex.IsMatch(Code, "^" & UriRegexPatternTagDisplayTextCode & "$") Then
            Throw New EPCFieldInvalidException(EncodingScheme, "TAG_COLOR_CODE", EncodedColorCode, "The encoded color code has invalid character(s).")
        End If
        Return Code
    End Function

#End Region 'Field TAG_COLOR

#Region " Overrides "

    ''' <summary>
    ''' Encodes this tag body into a Uniform Resource Identifier (URI) according to the EPCglobal Tag Data Standard.
    ''' </summary>
    ''' <returns>Complete Encoding URI of this object.</returns>
    ''' <exception cref="EPCFieldInvalidException">If one or more fields has a value that is not valid for representation in an Encoding URI.</exception>
    ''' <exception cref="EPCUriInvalidException">If this Encoding URI cannot be fully constructed per the TDS specification.</exception>
    Public Overrides Function GetEncodingString() As String
        ' Header and SubHeader are read from word 0 of tag memory, so the URI shows whatever
        ' the tag holds there. Reading ColorCode may throw EPCFieldInvalidException.
        Return String.Format(UriTagBodyStringFormat, Header, SubHeader, ColorCode)
    End Function

    Protected Overrides ReadOnly Property _EncodingScheme() As String
        Get
            Return EncodingScheme
        End Get
    End Property

    Protected Overrides ReadOnly Property _UriTagType() As String
        Get
            Return UriTagType
        End Get
    End Property

#End Region 'Overrides

#Region " IComparable Implementation "

    ''' <summary>
    ''' Compares the current object with another object.
    ''' </summary>
    ''' <param name="obj">An object to compare with this object.</param>
    ''' <returns>-1 if this object is less than obj, 0 if equal, 1 if greater.</returns>
    Public Overloads Function CompareTo(ByVal obj As Object) As Integer
        ' Anything that is not a MelleLioTag reaches Compare as Nothing.
        Return Compare(Me, TryCast(obj, MelleLioTag))
    End Function

#End Region 'IComparable Implementation

#Region " IComparable(Of T) Implementation "

    ''' <summary>
    ''' Compares the current object with another object of the same type.
    ''' </summary>
    ''' <param name="other">An object to compare with this object.</param>
    ''' <returns>-1 if this object is less than other, 0 if equal, 1 if greater.</returns>
    Public Overloads Function CompareTo(ByVal other As CALVENEXPlacard) As Integer Implements IComparable(Of CALVENEXPlacard).CompareTo
        Return Compare(Me, other)
    End Function

#End Region 'IComparable(Of T) Implementation

#Region " IEquatable(Of T) Implementation "

    ''' <summary>
    ''' Indicates whether the current object is equal to another object of the same type.
    ''' </summary>
    ''' <param name="other">An object to compare with this object.</param>
    ''' <returns>true if the current object is equal to the other parameter; otherwise, false.</returns>
    ''' <remarks>Used in equality tests as part of LINQ extension methods.</remarks>
    Public Overloads Function Equals(ByVal other As CALVENEXPlacard) As Boolean Implements IEquatable(Of CALVENEXPlacard).Equals
        ' Equality is defined by EPCMemory.Compare, so it agrees with CompareTo.
        Return Compare(Me, other) = 0
    End Function

#End Region 'IEquatable(Of T) Implementation

#End Region 'CALVENEXPlacard Specific

#Region " Shared/Static Methods "

    ''' <summary>
    ''' Compares one CALVENEXPlacard tag instance to another.  Simply invokes <see cref="EPCMemory.Compare(Of TEPCMemory as EPCMemory)(EPCMemory, EPCMemory)">EPCMemory.Compare()</see>.
    ''' </summary>
    ''' <param name="v1">The first tag instance.</param>
    ''' <param name="v2">The second tag instance.</param>
    ''' <returns>-1 if v1 is less than v2, 0 if v1 is equal to v2, 1 if v1 is greater than v2.</returns>
    Public Overloads Shared Function Compare(ByVal v1 As [MelleLioTag], ByVal v2 As [MelleLioTag]) As Integer
        Return EPCMemory.Compare(v1, v2)
    End Function

#Region " Try Conversion Methods "

    ''' <summary>
    ''' Attempts to convert the array of words from a physical tag into an instance of an CALVENEXPlacard tag object.  Assumes that the PC field and EPC field components of
    ''' the Data array start with the PC field in Data(0), and the first EPC word in Data(1).
    ''' </summary>
    ''' <param name="Data">PC field and EPC words.  PC field in Data(0).</param>
    ''' <returns>CALVENEXPlacard tag object if successful.</returns>
    ''' <remarks>Returns Nothing or null if the data was not as expected.</remarks>
    Public Shared Overloads Function TryConvertTagDataToCALVENEXPlacard(ByVal Data() As UShort) As CALVENEXPlacard
        If Data Is Nothing Then Return Nothing
        ' Seven words are required: the PC word plus six EPC words, since 96 bits divided by
        ' 16 gives 6.
        If Data.Length <> 7 Then Return Nothing
        Dim Gen2PC As UShort = Data(0)
        ' This takes words 1 to 6, leaving out the PC in word 0.
        Dim EPCData() As UShort = ArrayEx.GetSubset(Data, 1, 6)
        Return TryConvertTagDataToCALVENEXPlacard(Gen2PC, EPCData)
    End Function

    ''' <summary>
    ''' Attempts to convert the array of words from a physical tag into an instance of an <see cref="CALVENEXPlacard">CALVENEXPlacard</see> tag object.
    ''' </summary>
    ''' <param name="Gen2PC">The word containing the ISO 18000-6C Gen2 PC data.</param>
    ''' <param name="EPCData">The words most commonly representing the Electronic Product Code (EPC) portion of the RFID tag.</param>
    ''' <returns>The <see cref="CALVENEXPlacard">CALVENEXPlacard</see> object if successful.</returns>
    ''' <remarks>Returns Nothing or null if the data was not a valid CALVENEX encoding.</remarks>
    Public Shared Overloads Function TryConvertTagDataToCALVENEXPlacard(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As CALVENEXPlacard
        If EPCData Is Nothing Then Return Nothing
        ' 96 bits is six 16-bit words, so any other length cannot be this tag type.
        If EPCData.Length <> 6 Then Return Nothing

        ' The factory may resolve the data to another tag type, and TryCast then yields
        ' Nothing.
        Return TryCast(TryConvertTagDataToEPCEncoding(Gen2PC, EPCData), CALVENEXPlacard)
    End Function

    ''' <summary>
    ''' Attempts to convert a String containing an RFID tag's EPC URI into an <see cref="CALVENEXPlacard">CALVENEXPlacard</see> tag object.
    ''' </summary>
    ''' <param name="RawURI">The raw EPC URI String.</param>
    ''' <returns>The <see cref="CALVENEXPlacard">CALVENEXPlacard</see> object if successful.</returns>
    ''' <remarks>Returns Nothing or null if the String was not a valid CALVENEX encoding.</remarks>
    Public Shared Overloads Function TryConvertRawURItoCALVENEXPlacard(ByVal RawURI As String) As CALVENEXPlacard
        If String.IsNullOrEmpty(RawURI) Then Return Nothing
        Return TryCast(TryConvertRawURIToEPCEncoding(RawURI), CALVENEXPlacard)
    End Function

    ''' <summary>
    ''' Attempts to convert a String containing an RFID tag's EPC memory in raw hex format into an <see cref="CALVENEXPlacard">CALVENEXPlacard</see> tag object.
    ''' </summary>
    ''' <param name="HexString">The raw EPC in Hex format.</param>
    ''' <returns>The <see cref="CALVENEXPlacard">CALVENEXPlacard</see> object if successful.</returns>
    ''' <remarks>Returns Nothing or null if the String was not a valid CALVENEX encoding.</remarks>
    Public Shared Overloads Function TryConvertTagHexToCALVENEXPlacard(ByVal HexString As String) As CALVENEXPlacard
        If String.IsNullOrEmpty(HexString) Then Return Nothing
        Return TryCast(TryConvertTagHexToEPCEncoding(HexString), CALVENEXPlacard)
    End Function

#End Region 'Try Conversion Methods

#Region " TAG DATA Encoding/Decoding "

    ''' <summary>
    ''' Helper function for TryParse* methods to create an CALVENEXPlacard object given the provided tag data.
    ''' </summary>
    ''' <param name="Gen2PC">The word containing the ISO 18000-6C Gen2 PC data.</param>
    ''' <param name="EPCData">The words constituting the Electronic Product Code (EPC) portion of the RFID tag.</param>
    ''' <returns>The <see cref="EPCEncoding">EPCEncoding</see> object associated with this RFID tag if successful.</returns>
    Public Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As EPCEncoding
        ' Any exception while building the hex string or parsing it becomes a Nothing result.
        Try
            ' The hex string is the PC as four digits, then PCHexSeparator, then each EPC word as
            ' four digits with no separator. For example, PC &H3107 gives "3107".
            Dim TagHex As String = Gen2PC.ToString("X4") & PCHexSeparator & ArrayEx.AsString(EPCData, "X4", "")
            Dim o As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseHex(TagHex, o)
            Return o
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Helper function for TryParse* methods to create an CALVENEXPlacard object given the provided raw Hex data.
    ''' </summary>
    ''' <param name="TagHex">The raw hex String of the tag contents to parse.</param>
    ''' <returns>The <see cref="EPCEncoding">EPCEncoding</see> object associated with this RFID tag if successful.</returns>
    Public Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
        ' Any exception from parsing becomes a Nothing result.
        Try
            Dim o As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseHex(TagHex, o)
            Return o
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Helper function for TryParse* methods to create an <see cref="EPCEncoding">EPCEncoding</see> object given the EPC Encoding URI.
    ''' </summary>
    ''' <param name="RawURI">The raw EPC URI.</param>
    ''' <returns>The resulting <see cref="EPCEncoding">EPCEncoding</see> object if successful.</returns>
    Public Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
        ' Any exception from parsing becomes a Nothing result.
        Try
            Dim o As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseRawUri(RawURI, o)
            Return o
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

#End Region 'TAG DATA Encoding/Decoding

#Region " URI Encoding/Decoding "

    ''' <summary>
    ''' Parses an CALVENEXPlacard object from a Tag URI requesting an CALVENEXPlacard tag.
    ''' </summary>
    ''' <param name="Uri">Tag URI indicating an CALVENEXPlacard.</param>
    ''' <returns>An CALVENEXPlacard object representing the tag.</returns>
    ''' <exception cref="EPCUriInvalidException">If the URI does not meet the full qualifications for this specific type of tag.</exception>
    Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As CALVENEXPlacard
        ' The short form, such as "calvenex-placard:1.0.RED", gets the "urn:mellelio:tag:"
        ' prefix so the full pattern below handles both forms. A Nothing Uri makes Regex throw
        ' ArgumentNullException.
        If Regex.IsMatch(Uri, UriRegexPatternTagShort) Then
            Uri = UriMelleLioTagTypePrefix & Uri
        End If

        ' The prefix is matched without regard to case, but header, sub-header and color code
        ' are matched case-sensitively.
        Dim m As Match = Regex.Match(Uri, UriRegexPatternTag)

        Dim TempTag As CALVENEXPlacard
        ' Splitting "urn:mellelio:tag:calvenex-placard:1.0.RED" on ':' gives urn, mellelio, tag,
        ' calvenex-placard and the body "1.0.RED" at index 4.
        Const BodyIdx As Integer = 4
        If m.Success Then
            Dim Parts() As String = Uri.Split(":"c)
            Dim Body As String = Parts(BodyIdx)
            Dim BodyParts() As String = Body.Split("."c)
            ' The pattern allows only "1" here and "0" for the sub-header, the same values the
            ' constructor writes, so these are not passed on.
            Dim Header As Byte = CByte(BodyParts(0))

            Dim SubHeader As Byte = CByte(BodyParts(1))
            Dim DisplayTextCode As String = BodyParts(2)

            Try
                ' The tag is built from the color code alone, and EncodeColorCode can still
                ' throw EPCFieldInvalidException.
                TempTag = New CALVENEXPlacard(DisplayTextCode)
            Catch ex As Exception
                Throw ex
            End Try
        Else
            ' A string matching neither form ends up here.
            Throw New EPCUriInvalidException(EncodingScheme, Uri)
        End If

        Return TempTag
    End Function

    ''' <summary>
    ''' Attempts to parses an CALVENEXPlacard object from a Tag URI requesting an CALVENEXPlacard tag.
    ''' </summary>
    ''' <param name="Str">Tag URI indicating an CALVENEXPlacard.</param>
    ''' <returns>True if successful.</returns>
    Public Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As CALVENEXPlacard) As Boolean
        Try
            ' Every exception, including one from a Nothing input, becomes False with Tag set
            ' to Nothing.
            Tag = ParseTagEncodingURI(Str)
            Return True
        Catch
            Tag = Nothing
            Return False
        End Try
    End Function

#End Region 'URI Encoding/Decoding

#Region " Validation Methods "

    ''' <summary>
    ''' Validates that a value for the Gen2PC (Gen2 Protocol Control) value.
    ''' </summary>
    ''' <param name="Gen2PC">The Gen2 PC value.</param>
    ''' <returns>True if this value will permit encoding this type of tag.</returns>
    Public Shared Function IsValidGen2PC(ByVal Gen2PC As UShort) As Boolean
        ' The word count in the PC must equal the words needed for 96 bits.
        If Functions.GetNumWordsFromPC(Gen2PC) <> Functions.WordsForNumBits(CALVENEXPlacard.NumBits) Then Return False
        ' The toggle bit must be set, as the MelleLioTag constructors always encode it with
        ' True.
        If Not Functions.GetNSIToggleBitFromPC(Gen2PC) Then Return False
        ' AFI 7 matches the constructor and CALVENEXPlacardFactory.IsValidAFI.
        Return Functions.GetAFIFromPC(Gen2PC) = 7
    End Function

    ''' <summary>
    ''' Validates that a value for TAG_DISPLAY_TEXT_CODE is valid for this class of tags.
    ''' </summary>
    ''' <param name="ColorCode">The tag display color code to validate.</param>
    ''' <returns>True if TAG_COLOR_CODE is valid.</returns>
    ''' <remarks>Color codes are 1 to 4 characters, digits or upper-case letters.</remarks>
    Public Shared Function IsValidColorCode(ByVal ColorCode As String, Optional ByRef Reason As String = Nothing) As Boolean
        If ColorCode Is Nothing Then
            Reason = "TAG_DISPLAY_TEXT_CODE cannot be Nothing."
            Return False
        End If
        ' Surrounding white space is ignored, and only the trimmed value is checked.
        ColorCode = ColorCode.Trim
        If ColorCode.Length = 0 Then
            Reason = "TAG_DISPLAY_TEXT_CODE cannot be all white-space."
            Return False
        End If
        If ColorCode.Length > MaxColorCodeRefLength Then
            Reason = "TAG_DISPLAY_TEXT_CODE cannot exceed 4 characters per TDS 1.4 specification."
            Return False
        End If

        If Not Regex.IsMatch(ColorCode, "^" & UriRegexPatternTagDisplayTextCode & "$") Then
            Reason = "TAG_DISPLAY_TEXT_CODE has invalid character(s)."
            Return False
        End If

        ' Reason is ByRef and is written on every path, so a message from an earlier failed
        ' call does not survive a success.
        Reason = Nothing
        Return True
    End Function

#End Region 'Validation Methods

#End Region 'Shared/Static Methods

End Class

#Region " class CALVENEXPlacardFactory "

Public Class CALVENEXPlacardFactory
    Inherits NonEPCTagSubFactory

#Region " Singleton Interface "

    ''' <summary>
    ''' The single instance is created with the class, and Instance and Register both hand out
    ''' this object.
    ''' </summary>
    Protected Shared mInstance As New CALVENEXPlacardFactory()

    ''' <summary>
    ''' Singleton access to this class.
    ''' </summary>
    Public Shared ReadOnly Property Instance() As CALVENEXPlacardFactory
        Get
            Return mInstance
        End Get
    End Property

    ''' <summary>
    ''' Register this factory instance to the NonEPCTagFactory.
    ''' </summary>
    Public Shared Sub Register()
        ' Every call passes the same shared instance.
        NonEPCTagFactory.Register(mInstance)
    End Sub

    ''' <summary>
    ''' The constructor is protected so outside code cannot create further instances, though
    ''' derived classes still can.
    ''' </summary>
    Protected Sub New()
    End Sub

#End Region 'Singleton Interface

    ''' <summary>
    ''' Determines if the specified AFI code is applicable to this tag class.
    ''' </summary>
    ''' <param name="AFI">AFI value to test.</param>
    ''' <returns>True if tag class is valid.</returns>
    Public Overrides Function IsValidAFI(ByVal AFI As Byte) As Boolean
        ' Only AFI 7 is accepted, the value CALVENEXPlacard's constructor writes.
        Select Case AFI
            Case 7
                Return True
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' Determines if the supplied URI is valid for this type of tag.
    ''' </summary>
    ''' <param name="Uri">The string to test.</param>
    ''' <returns>True if valid.</returns>
    Public Overrides Function IsValidTagEncoding(ByVal Uri As String) As Boolean
        ' Only the full form with the urn prefix is accepted here, unlike ParseTagEncodingURI,
        ' which also takes the short form.
        Return Regex.IsMatch(Uri, CALVENEXPlacard.UriRegexPatternTag)
    End Function

    ''' <summary>
    ''' Creates an instance of an NonEPCTag representing this tag type, given an array containing the Gen2 PC and EPC data.
    ''' </summary>
    ''' <param name="Gen2PC">The ISO 18000-6C Gen2 PC Word for this transponder.</param>
    ''' <param name="EPCData">Following words which constitute the EPC portion of the RFID transponder tag memory.</param>
    ''' <returns>Type-specific instance if successful.</returns>
    Public Overrides Function Create(ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
        Return Create(-1, Gen2PC, EPCData)
    End Function

    ''' <summary>
    ''' Creates an instance of an NonEPCTag representing this tag type, given an array containing the Gen2 PC and EPC data.
    ''' </summary>
    ''' <param name="NumBits">Number of bits in the tag.</param>
    ''' <param name="Gen2PC">The ISO 18000-6C Gen2 PC Word for this transponder.</param>
    ''' <param name="EPCData">Following words which constitute the EPC portion of the RFID transponder tag memory.</param>
    ''' <returns>Type-specific instance if successful.</returns>
    Public Overrides Function Create(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort) As NonEPCTag
        ' Checking the PC first guarantees AFI 7, so the constructor's AFI test cannot throw
        ' for any PC that gets past this line.
        If Not CALVENEXPlacard.IsValidGen2PC(Gen2PC) Then Return Nothing

        ' A tag whose header, sub-header, color code or reserved bits fail IsValid is dropped,
        ' and Nothing is returned rather than an exception.
        Dim TempTag As New CALVENEXPlacard(Gen2PC, EPCData)
        If Not TempTag.IsValid() Then
            TempTag = Nothing
        End If
        Return TempTag
    End Function

    ''' <summary>
    ''' Creates an instance of an NonEPCTag representing this tag type, given an EPC Encoding URI of this tag type.
    ''' </summary>
    ''' <param name="Uri">The EPC Encoding URI string represeting the tag body.</param>
    ''' <returns>Type-specific instance if successful.</returns>
    Public Overrides Function ParseTagEncodingUri(ByVal Uri As String) As NonEPCTag
        Return CALVENEXPlacard.ParseTagEncodingURI(Uri)
    End Function

End Class

#End Region 'class CALVENEXPlacardFactory
