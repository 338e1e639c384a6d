Option Strict On

Imports RenleTro.Utility
Imports RenleTro.RFID.EPCglobal.TDS
Imports System.Text.RegularExpressions

''' <summary>
''' Employee Tag
''' </summary>
''' <remarks>
''' As with all tags in CALVENEXLib, this should be treated as an immutable object.
''' </remarks>
<CLSCompliant(False)> _
Public Class CALVENEXEmployee
Inherits MelleLio.MelleLioTag
Implements IComparable(Of CALVENEXEmployee)
Implements IEquatable(Of CALVENEXEmployee)

#Region "Constant Values"

    ''' <summary>
    ''' Default PC Value
    ''' </summary>
    Public Const DefaultPC As UInt16 = &H3107

''' <summary>
''' Number of total bits for an employee tag
''' </summary>
Public Const NumBits As Int32 = 96

''' <summary>
''' Standard EPC Binary Encoding String for this tag type
''' </summary>
Public Const EncodingScheme As String = "CALVENEX-Employee"

''' <summary>
''' TAG-URI Component: Tag Type
''' </summary>
Public Const UriTagType As String = "calvenex-employee"

''' <summary>
''' TAG-URI Regex Component: Prefix
''' </summary>
Public Const UriRegexPatternPrefix As String = "urn:mellelio:tag:calvenex-employee:"

''' <summary>
''' TAG-URI Regex Component: Header
''' </summary>
Private Const UriRegexPatternFormatHeader As String = "(1)"

''' <summary>
''' TAG-URI Regex Component: Sub-Header
''' </summary>
Private Const UriRegexPatternFormatSubHeader As String = "(1)"

''' <summary>
''' TAG-URI Regex Component: Employee Badge ID
''' </summary>
Private Const UriRegexPatternEmployeeBadgeId As String = "[0-9A-Z]{1,8}"

''' <summary>
''' TAG-URI Regex Pattern: Tag Body
''' </summary>
    Public Const UriRegexPatternTagBody As String = UriRegexPatternFormatHeader & "\." & UriRegexPatternFormatSubHeader & "\." & UriRegexPatternEmployeeBadgeId

''' <summary>
''' TAG-URI Regex Pattern: Long-Form URI
''' </summary>
Public Const UriRegexPatternTag As String = "^(?i)" & UriRegexPatternPrefix & "(?-i)" & UriRegexPatternTagBody & "$"

''' <summary>
''' TAG-URI Regex Pattern: Short-Form URI
''' </summary>
Public Const UriRegexPatternTagShort As String = "^(?i)" & UriTagType & ":" & "(?-i)" & UriRegexPatternTagBody & "$"

''' <summary>
''' Minimum header value
''' </summary>
Public Const MinHeaderValue As Byte = 1

''' <summary>
''' Maximum header value
''' </summary>
Public Const MaxHeaderValue As Byte = 1

''' <summary>
''' Minimum sub-header value
''' </summary>
Public Const MinSubHeaderValue As Byte = 1

''' <summary>
''' Maximum sub-header value
''' </summary>
Public Const MaxSubHeaderValue As Byte = 1

''' <summary>
''' Minimum length of the badge identifier
''' </summary>
Public Const MinBadgeIdRefLength As Int32 = 1

''' <summary>
''' Maximum length of the badge identifier
''' </summary>
Public Const MaxBadgeIdRefLength As Int32 = 8

''' <summary>
''' Minimum UInt64 value of the badge identifier
''' </summary>
Public Const MinBadgeIdNumericValue As UInt64 = 0UL

''' <summary>
''' Maximum UInt64 value of the badge identifier
''' </summary>
    Public Const MaxBadgeIdNumericValue As UInt64 = &HFFFFFFFFFFFFFFFFUL

#End Region

''' <summary>
''' Constructor
''' </summary>
''' <param name="EmployeeBadgeId">A worker identifer</param>
Public Sub New(ByVal EmployeeBadgeId As String)
        ' Header and sub-header are set to 1, the only value their Min/Max constants allow.
        ' BadgeId is assigned next, so an ID that EncodeBadgeId rejects makes this constructor
        ' throw.
        MyBase.New(NumBits, 7, MinHeaderValue, MinSubHeaderValue)
Me.BadgeId = EmployeeBadgeId
End Sub

''' <summary>
''' Get/Set the Employee Badge ID
''' </summary>
''' <value>String, Length Between 1 and 8, Regex "[0-9A-Z]{1,8}"</value>
''' <returns>String, Length Between 1 and 8, Regex "[0-9A-Z]{1,8}"</returns>
Public Property BadgeId() As String
Get
            ' The badge ID occupies bits 79 down to 16: 64 bits, one ASCII byte per character,
            ' eight characters.
            Return GetEPCField(My.Resources.FieldIdBadgeId, 79, 16, AddressOf CALVENEXEmployee.DecodeBadgeId)
End Get
Set(ByVal Value As String)
            ' Goes through EncodeBadgeId, which throws on a bad length or pattern. Unlike
            ' IsValidEmployeeBadgeId, the value is not trimmed first.
            SetEPCField(My.Resources.FieldIdBadgeId, 79, 16, AddressOf CALVENEXEmployee.EncodeBadgeId, Value)
End Set
End Property

''' <summary>
''' Get the Tag URI Representation for this tag
''' </summary>
Public Overrides Function GetEncodingString() As String
' Supplies Header, SubHeader and BadgeId in the same order as the dotted components of
' UriRegexPatternTagBody.
Return String.Format(My.Resources.UriTagFormatMellelioTagStandard, Me.Header, Me.SubHeader, Me.BadgeId)
End Function

''' <summary>
    ''' Compare this tag against another object
    ''' </summary>
    ''' <param name="obj">The object to compare the ID of against this one.</param>
    Public Function CompareTo(ByVal obj As Object) As Integer
        ' An object that is not a MelleLioTag is passed to Compare as Nothing.
        Return CALVENEXEmployee.Compare(Me, TryCast(obj, MelleLio.MelleLioTag))
    End Function

''' <summary>
''' Implements IComparable(Of CALVENEXEmployee).CompareTo()
''' </summary>
''' <param name="other">Another CALVENEXEmployee object to compare ourselves to</param>
''' <returns>
''' Less than 0, if this object is less than other.
''' 0, if this object equals other.
''' Greater than 0, if this object is greater than other.
''' </returns>
Public Function CompareTo(ByVal other As CALVENEXEmployee) As Integer Implements System.IComparable(Of CALVENEXEmployee).CompareTo
Return CALVENEXEmployee.Compare(Me, other)
End Function

''' <summary>
''' Implements IEquatable(Of CALVENEXEmployee).Equals()
''' </summary>
''' <param name="other">Another CALVENEXEmployee object to determine if we equal</param>
''' <returns>True, if equal.  False otherwise.</returns>
Public Overloads Function Equals(ByVal other As CALVENEXEmployee) As Boolean Implements System.IEquatable(Of CALVENEXEmployee).Equals
' Equality is defined through Compare, so it always agrees with CompareTo.
Return (CALVENEXEmployee.Compare(Me, other) = 0)
End Function

''' <summary>
''' Compare two employee tags
''' </summary>
''' <param name="v1">The first (left) tag</param>
''' <param name="v2">The second (right) tag</param>
Public Shared Shadows Function Compare(ByVal v1 As MelleLio.MelleLioTag, ByVal v2 As MelleLio.MelleLioTag) As Integer
' Accepts any MelleLioTag, not just employee tags. The comparison is done on the EPC
' memory.
Return EPCMemory.Compare(v1, v2)
End Function

''' <summary>
''' Check if the object is valid
''' </summary>
Public Function IsValid() As Boolean
        ' Full 96-bit layout: bits 95-88 must be 1, bits 87-80 must be 1, bits 79-16 hold the
        ' badge ID, and bits 15-0 must be 0. Each check runs only if the previous ones passed.
        Dim Valid As Boolean = Me.IsEPCFieldInRange("Filter", 95, 88, MinHeaderValue, MaxHeaderValue)
        If Valid Then
            Valid = Me.IsEPCFieldInRange("SuperFilter", 87, 80, MinSubHeaderValue, MaxSubHeaderValue)
        End If
        If (Valid) Then
' The field is read undecoded and tested with IsBadgeIdValid, so bad content
' yields False instead of the exception DecodeBadgeId would throw.
Valid = CALVENEXEmployee.IsBadgeIdValid(Me.GetEPCField(My.Resources.FieldIdBadgeId, 79, 16))
End If
If (Valid) Then
Valid = Me.IsEPCFieldInRange("Flags", 15, 0, 0UL, 0UL)
End If
Return Valid
End Function

#Region "CALVENEXEmployee Converters"

''' <summary>
''' Try to Convert CALVENEXLib Tag PC/EPC Data (Gen2PC() with EPCData must = 7) to CALVENEXEmployee
''' </summary>
''' <param name="Data">PC() + EPCData()</param>
''' <returns>CALVENEXEmployee, or Nothing</returns>
Public Shared Function TryConvertTagDataToCALVENEXEmployee(ByVal Data() As UInt16) As CALVENEXEmployee
If (Data Is Nothing) Then
Return Nothing
ElseIf (Data.Length <> (CALVENEXEmployee.NumBits \ 16) + 1) Then
Return Nothing
Else
Dim PC As UInt16 = Data(0)
' Skips the PC at index 0 and takes the 6 EPC words.
Dim EPCData() As UInt16 = Data.GetSubset(1, CALVENEXEmployee.NumBits \ 16)
Return CALVENEXEmployee.TryConvertTagDataToCALVENEXEmployee(PC, EPCData)
End If
End Function

''' <summary>
''' Try to Convert PC/EPC Data (EPCData() must = 6) to CALVENEXEmployee
''' </summary>
''' <param name="Gen2PC" />
''' <param name="EPCData" />
''' <returns>CALVENEXEmployee or Nothing</returns>
Public Shared Function TryConvertTagDataToCALVENEXEmployee(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As CALVENEXEmployee
If (EPCData Is Nothing) Then
Return Nothing
ElseIf (EPCData.Length <> CALVENEXEmployee.NumBits \ 16) Then
Return Nothing
Else
            ' Data that parses as some other encoding gives Nothing here, never an object of
            ' the wrong type.
            Return TryCast(CALVENEXEmployee.TryConvertTagDataToEPCEncoding(Gen2PC, EPCData), CALVENEXEmployee)
End If
End Function

    ''' <summary>
''' Try to Convert Long-Form URI to CALVENEXEmployee
    ''' </summary>
    ''' <param name="RawURI" />
    ''' <returns>CALVENEXEmployee or Nothing</returns>
Public Shared Function TryConvertRawURItoCALVENEXEmployee(ByVal RawURI As String) As CALVENEXEmployee
If (String.IsNullOrEmpty(RawURI)) Then
Return Nothing
Else
Return TryCast(CALVENEXEmployee.TryConvertRawURIToEPCEncoding(RawURI), CALVENEXEmployee)
End If
End Function

''' <summary>
''' Try to Convert Tag Hex to Employee Tag
    ''' </summary>
    ''' <param name="HexString" />
    ''' <returns>CALVENEXEmployee or Nothing</returns>
Public Shared Function TryConvertTagHexToCALVENEXEmployee(ByVal HexString As String) As CALVENEXEmployee
If (String.IsNullOrEmpty(HexString)) Then
Return Nothing
Else
Return TryCast(CALVENEXEmployee.TryConvertTagHexToEPCEncoding(HexString), CALVENEXEmployee)
End If
End Function
#End Region

#Region "EPCEncoding Converters"

''' <summary>
''' Try to Convert CALVENEXLib Tag PC/EPC Data to EPCEncoding
''' </summary>
''' <param name="Gen2PC">Tag PC</param>
''' <param name="EPCData">Tag Data</param>
''' <returns>EPCEncoding object or Nothing</returns>
Public Shared Function TryConvertTagDataToEPCEncoding(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16) As EPCEncoding
Try
' The hex text is built from the PC, the separator resource, and then the EPC
' words with no separator between them.
Dim TagHex As String = String.Concat(Gen2PC.ToString(My.Resources.FormatHex), My.Resources.FormatHexStr, EPCData.AsString(My.Resources.FormatHex, ""))
Dim T As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseHex(TagHex, T)
Return T
Catch
Return Nothing
End Try
End Function
''' <summary>
''' Try to Convert Legacy Binary MelleLioTag Encoding to EPCEncoding
''' </summary>
''' <param name="TagHex">Tag Encoding as String</param>
''' <returns>EPCEncoding object or Nothing</returns>
Public Shared Function TryConvertTagHexToEPCEncoding(ByVal TagHex As String) As EPCEncoding
Try
Dim T As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseHex(TagHex, T)
Return T
Catch ex As Exception
Return Nothing
End Try
End Function
''' <summary>
''' Try to Convert Raw URI to EPCEncoding
''' </summary>
''' <param name="RawURI">Tag Encoding URI as String</param>
''' <returns>EPCEncoding object or Nothing</returns>
Public Shared Function TryConvertRawURIToEPCEncoding(ByVal RawURI As String) As EPCEncoding
Try
Dim T As EPCEncoding = Nothing
            EPCEncodingFactory.TryParseRawUri(RawURI, T)
Return T
Catch ex As Exception
Return Nothing
End Try
End Function
#End Region

#Region "URI Parsing and Validation"

''' <summary>
''' Parse a RawUri into a Tag Object
''' </summary>
''' <param name="Uri">CALVENEXEmployee RawUri (EPC Tag URI format)</param>
Public Shared Function ParseTagEncodingURI(ByVal Uri As String) As CALVENEXEmployee
' Input in the scheme-less form gets the scheme prefixed, so only the long-form
' pattern needs testing.
If (Regex.IsMatch(Uri, My.Resources.FormatUriWithoutScheme)) Then Uri = My.Resources.UriScheme & Uri
' The prefix is matched without regard to case, but the body is case-sensitive and
' anchored. For example, "urn:mellelio:tag:calvenex-employee:1.1.AB12" matches, while
' "...:1.1.ab12" does not.
If (Regex.Match(Uri, CALVENEXEmployee.UriRegexPatternTag).Success) Then
Dim UriParts() As String = Uri.Split(":"c)
' Splitting the long form on ':' gives urn, mellelio, tag, calvenex-employee and the
' body, so the body is at index 4. The regex admits no ':' or '.' inside the badge
' ID.
Dim UriBody As String = UriParts(4)
Dim Components() As String = UriBody.Split("."c)
            Dim Header As Byte = CByte(Components(0))
            Dim SubHeader As Byte = CByte(Components(1))
            Dim BadgeID As String = Components(2)
Try
	Return New CALVENEXEmployee(BadgeID)
Catch ex As Exception
	Throw ex
End Try
Else
' A mismatch throws here; TryParseTagEncodingURI turns this exception into False.
Throw New EPCUriInvalidException(My.Resources.UriTagFormatMellelioTag, Uri)
End If
End Function
''' <summary>
''' Parse a RawURI into a Tag Object
''' </summary>
''' <param name="Str">CALVENEXEmployee RawUri (EPC Tag URI format)</param>
''' <param name="Tag">CALVENEXEmployee Object or Nothing</param>
''' <returns>True on Success.</returns>
Public Overloads Shared Function TryParseTagEncodingURI(ByVal Str As String, ByRef Tag As CALVENEXEmployee) As Boolean
Try
' Any exception, including one from the constructor, yields False with Tag set to
' Nothing.
Tag = ParseTagEncodingURI(Str)
Return True
Catch ex As Exception
Tag = Nothing
Return False
End Try
End Function

''' <summary>
''' Check to see if a PC is valid to be an CALVENEXEmployee
    ''' </summary>
    ''' <param name="Gen2PC">ISO Gen2 PC Word as UInt16</param>
    ''' <returns>True, if OK</returns>
Public Shared Function IsValidGen2PC(ByVal Gen2PC As UInt16) As Boolean
' Three checks in order: the PC length must equal the words for 96 bits (6), the NSI
' toggle bit must be set, and the AFI must be 7.
If (RenleTro.RFID.EPCglobal.TDS.Functions.GetNumWordsFromPC(Gen2PC) <> RenleTro.RFID.EPCglobal.TDS.Functions.WordsForNumBits(CALVENEXEmployee.NumBits)) Then
Return False
        ElseIf (Not RenleTro.RFID.EPCglobal.TDS.Functions.GetNSIToggleBitFromPC(Gen2PC)) Then
            Return False
        Else
            Return (RenleTro.RFID.EPCglobal.TDS.Functions.GetAFIFromPC(Gen2PC) = 7)
        End If
    End Function

    ''' <summary>
    ''' Is the given employee badge id valid?
    ''' </summary>
    ''' <param name="BadgeId">Input Badge ID</param>
    ''' <param name="Reason">The invalidation reason, if any.</param>
    ''' <returns>True, if valid</returns>
    Public Shared Function IsValidEmployeeBadgeId(ByVal BadgeId As String, Optional ByRef Reason As String = Nothing) As Boolean
        If (BadgeId Is Nothing) Then
            Reason = My.Resources.EmployeeBadgeIdNull
            Return False
        Else
            ' Surrounding whitespace is removed before the checks, so " AB12 " counts as 4
            ' characters. The trimmed value is not passed back to the caller.
            BadgeId = BadgeId.Trim()
            If (BadgeId.Length = 0) Then
                Reason = My.Resources.EmployeeBadgeIdEmpty
                Return False
            ElseIf (BadgeId.Length > CALVENEXEmployee.MaxBadgeIdRefLength) Then
                Reason = My.Resources.EmployeeBadgeIdGreaterThan8
                Return False
            ElseIf Not System.Text.RegularExpressions.Regex.IsMatch(BadgeId, "^" & CALVENEXEmployee.UriRegexPatternEmployeeBadgeId & "$") Then
                Reason = My.Resources.EmployeeBadgeIdUriFriendlyRegex
                Return False
            End If
        End If
        ' Reason is cleared on success so that a reused variable does not keep an earlier
        ' message.
        Reason = Nothing
        Return True
    End Function

#End Region

Protected Overrides ReadOnly Property _EncodingScheme() As String
Get
Return My.Resources.UriTagFormatMellelioTag
End Get
End Property

Protected Overrides ReadOnly Property _UriTagType() As String
Get
Return CALVENEXEmployee.UriTagType
End Get
End Property

''' <summary>
    ''' Check if Badge Id is valid
    ''' </summary>
    ''' <param name="EncodedBadgeId">UInt64: Badge ID</param>
    ''' <returns>True, if okay</returns>
    Protected Shared Function IsBadgeIdValid(ByVal EncodedBadgeId As UInt64) As Boolean
Dim bw As New ByteWriter
bw.Write(EncodedBadgeId And CALVENEXEmployee.MaxBadgeIdNumericValue)
' Applies the same byte-to-text steps as DecodeBadgeId, so IsValid accepts what
' BadgeId can read.
Return System.Text.RegularExpressions.Regex.IsMatch(System.Text.Encoding.UTF8.GetString(bw.Data, 0, bw.Data.Length).Trim.Replace(My.Resources.FormatControlCharacters, ""), "^" & CALVENEXEmployee.UriRegexPatternEmployeeBadgeId & "$")
End Function

''' <summary>
''' Encode a user-readable badge ID using 7-bit ASCII
''' </summary>
''' <param name="BadgeId">String (Length between 1-8)</param>
''' <returns>UInt64 value of the encoded badge ID</returns>
    Protected Shared Function EncodeBadgeId(ByVal BadgeId As String) As UInt64
If (BadgeId.Length < CALVENEXEmployee.MinBadgeIdRefLength) Then
Throw New EPCFieldInvalidException(My.Resources.UriTagFormatMellelioTag, My.Resources.FieldIdBadgeId, BadgeId, "is below the minimum length")
ElseIf (BadgeId.Length > CALVENEXEmployee.MaxBadgeIdRefLength) Then
Throw New EPCFieldInvalidException(My.Resources.UriTagFormatMellelioTag, My.Resources.FieldIdBadgeId, BadgeId, "is beyond the max length")
ElseIf (Not System.Text.RegularExpressions.Regex.IsMatch(BadgeId, "^" & CALVENEXEmployee.UriRegexPatternEmployeeBadgeId & "$")) Then
Throw New EPCFieldInvalidException(My.Resources.UriTagFormatMellelioTag, My.Resources.FieldIdBadgeId, BadgeId, "failed to meet URI-Regex friendliness")
Else
' Padding to 8 characters always gives 8 bytes, which is 64 bits. For example,
' "AB12" becomes "AB12    ", which is the bytes 41 42 31 32 20 20 20 20.
Dim TextBytes() As Byte = System.Text.Encoding.ASCII.GetBytes(BadgeId.PadRight(8, " "c))
Return New ByteReader(TextBytes).ReadUInt64
        End If
    End Function
    ''' <summary>
    ''' Decode a numeric badge ID back into a user-readable ASCII string
    ''' </summary>
    ''' <param name="EncodedBadgeId">UInt64 value of the encoded badge ID</param>
    ''' <returns>String (Length between 1-8)</returns>
    Protected Shared Function DecodeBadgeId(ByVal EncodedBadgeId As UInt64) As String
        Dim bw As New ByteWriter
        bw.Write(EncodedBadgeId And CALVENEXEmployee.MaxBadgeIdNumericValue)
        ' Trim removes the space padding added by EncodeBadgeId, so "AB12" round-trips to
        ' "AB12".
        Dim Str As String = System.Text.Encoding.UTF8.GetString(bw.Data, 0, bw.Data.Length).Trim.Replace(My.Resources.FormatControlCharacters, "")
        If (Not System.Text.RegularExpressions.Regex.IsMatch(Str, "^" & CALVENEXEmployee.UriRegexPatternEmployeeBadgeId & "$")) Then
            ' Throws rather than returning, so reading BadgeId on content that fails the
            ' pattern raises EPCFieldInvalidException.
            Throw New EPCFieldInvalidException(My.Resources.UriTagFormatMellelioTag, "BadgeId", EncodedBadgeId, "decode did not meet Uri-Regex Pattern friendliness")
        Else
            Return Str
        End If
    End Function

''' <summary>
''' Constructor
''' </summary>
''' <param name="Gen2PC">ISO Gen2 PC</param>
''' <param name="EPCData">EPC UInt16() Payload</param>
Protected Friend Sub New(ByVal Gen2PC As UInt16, ByVal EPCData() As UInt16)
MyBase.New()
Dim AFI As Byte = RenleTro.RFID.EPCglobal.TDS.Functions.GetAFIFromPC(Gen2PC)
' Any AFI other than 7 is rejected with an ArgumentException before the tag memory is
' initialised.
If (AFI <> 7) Then
Throw New ArgumentException(String.Format(My.Resources.InvalidAFIError, Gen2PC, AFI), "CALVENEXEmployee.ctor: PC")
Else
Me.InitMelleLioTag(CALVENEXEmployee.NumBits, Gen2PC, EPCData)
End If
End Sub
End Class
