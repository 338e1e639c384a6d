Imports RenleTro.RFID.EPCglobal.TDS
Imports RenleTro.Utility

Namespace MelleLio

    ''' <summary>
    ''' Base class definition for all MelleLio Tag types.
    ''' </summary>
    ''' <remarks>Adds MelleLio namespace and all classes off of MelleLio namespace.</remarks>
    <DebuggerDisplay("{ToString(),nq}")> _
    <CLSCompliant(False)> _
    Public MustInherit Class MelleLioTag
        Inherits NonEPCTag

#Region " Public Constants "

        ''' <summary>
        ''' The unique MelleLio NID.
        ''' </summary>
        Public Const UrnMelleLioNamespaceId As String = "mellelio"

        ''' <summary>
        ''' Prefix for tag URI's based on the <see cref="_UriTagType">_UriTagType</see> property value.
        ''' </summary>
        Public Const UriMelleLioTagTypePrefix As String = "urn:mellelio:tag:"

        ''' <summary>
        ''' Regex pattern for the tag type.  Used by the <see cref="_UriTagType">_UriTagType</see> property value.
        ''' </summary>
        Public Const UriMelleLioTagTypeRegexPattern As String = "[a-z]+-[0-9]+"

        ''' <summary>
        ''' Regex pattern for the tag body.  Basically anything goes at this "level" (unless overriden in derived classes).
        ''' </summary>
        Public Const UriMelleLioTagBodyRegexPattern As String = ".+"

        ''' <summary>
        ''' This is written out in full, so keep it in step with UriMelleLioTagTypePrefix,
        ''' UriMelleLioTagTypeRegexPattern and UriMelleLioTagBodyRegexPattern.
        ''' </summary>
        Public Const UriMelleLioTagEncodingRegexPattern As String = "^urn:mellelio:tag:[a-z]+-[0-9]+:.+$"

        ''' <summary>
        ''' This is the same pattern as above without the urn prefix, and must change with it.
        ''' </summary>
        Public Const UriMelleLioTagEncodingRegexPatternTagShort As String = "^[a-z]+-[0-9]+:.+$"

#End Region 'Public Constants

        ''' <summary>
        ''' Indicates what type of identifier this type of tag uses to describe itself in its Tag URI.
        ''' </summary>
        Protected MustOverride ReadOnly Property _UriTagType() As String

        Public ReadOnly Property Header() As Byte
            Get
                If mEPCData.Length < 1 Then Throw New Exception("Class representation error for RFID tag.")
                ' Header is the high byte of EPC word 0, so for &H0100 it is 1.
                Return CByte(mEPCData(0) >> 8US)
            End Get
        End Property

        Public ReadOnly Property SubHeader() As Byte
            Get
                If mEPCData.Length < 1 Then Throw New Exception("Class representation error for RFID tag.")
                ' SubHeader is the low byte of EPC word 0, so for &H0100 it is 0.
                Return CByte(mEPCData(0) And &HFF)
            End Get
        End Property

        ''' <summary>
        ''' The <c>MelleLioTag</c> implementation of UriTagPrefix returns <see cref="UriMelleLioTagTypePrefix">UriMelleLioTagTypePrefix</see> + 
        ''' <see cref="_UriTagType">_UriTagType()</see> + the tag URI separator.
        ''' </summary>
        ''' <value>The URI tag encoding type prefix for this class of <see cref="EPCEncoding">EPCEncoding</see>.</value>
        ''' <returns>The URI tag encoding type prefix for this class of EPCEncoding.</returns>
        Public Overrides ReadOnly Property UriTagPrefix() As String
            Get
                Dim Prefix As String = _UriTagType
                ' With no tag type the result is Nothing rather than a partial prefix.
                If Prefix Is Nothing Then
                    Return Nothing
                Else
                    Return UriMelleLioTagTypePrefix & Prefix & tdsTagUriSeparator
                End If
            End Get
        End Property

        Protected Sub New()
            MyBase.New()
        End Sub

        Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte)
            ' The word count comes from NumBits, and the toggle bit is always set.
            Dim PC As UShort = Functions.EncodeProtocolControl(Functions.WordsForNumBits(NumBits), True, AFI)
            Dim EPCData() As UShort = EPCEncoding.CreateEPCDataArray(Functions.WordsForNumBits(NumBits))
            InitMelleLioTag(NumBits, PC, EPCData)
        End Sub

        Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal Header As Byte, ByVal SubHeader As Byte)
            Dim PC As UShort = Functions.EncodeProtocolControl(Functions.WordsForNumBits(NumBits), True, AFI)
            ' This calls the shared CreateEPCDataArray below, which writes header and sub-header
            ' into word 0.
            Dim EPCData() As UShort = CreateEPCDataArray(Functions.WordsForNumBits(NumBits), Header, SubHeader)
            InitMelleLioTag(NumBits, PC, EPCData)
        End Sub

        Protected Sub New(ByVal NumBits As Integer, ByVal AFI As Byte, ByVal EPCData() As UShort)
            Dim PC As UShort = Functions.EncodeProtocolControl(Functions.WordsForNumBits(NumBits), True, AFI)
            InitMelleLioTag(NumBits, PC, EPCData)
        End Sub

        Protected Sub New(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
            InitMelleLioTag(NumBits, Gen2PC, EPCData)
        End Sub

        Protected Sub InitMelleLioTag(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort)
            MyBase.InitNonEPCTag(NumBits, Gen2PC, EPCData)
        End Sub

        Protected Sub InitMelleLioTag(ByVal NumBits As Integer, ByVal Gen2PC As UShort, ByVal EPCData() As UShort, ByVal ExpectedHeaderByte As Byte, ByVal ExpectedSubHeaderByte As Byte)
            ' The base is initialised first and word 0 checked afterwards. A mismatch throws
            ' ArgumentException, so the constructor fails.
            InitMelleLioTag(NumBits, Gen2PC, EPCData)

            Dim HeaderByte As Byte = CByte(EPCData(0) >> 8US)
            If HeaderByte <> ExpectedHeaderByte Then
                Throw New ArgumentException(String.Format("Header values are {0}, but this class only accepts values starting with {1}.", HeaderByte, ExpectedHeaderByte), "Gen2PC and EPCData first word.")
            End If
            Dim SubHeaderByte As Byte = CByte(EPCData(0) And &HFF)
            If SubHeaderByte <> ExpectedSubHeaderByte Then
                Throw New ArgumentException(String.Format("Sub-Header values are {0}, but this class only accepts values starting with {1}.", SubHeaderByte, ExpectedSubHeaderByte), "Gen2PC and EPCData first word.")
            End If
        End Sub

        Protected Shared Function CreateEPCDataArray(ByVal NumWords As Integer, ByVal Header As Byte, ByVal SubHeader As Byte) As UShort()
            ' VB sizes arrays by upper bound, so this holds NumWords words, all zero. Only word 0
            ' is set, and header 1 with sub-header 0 gives &H0100.
            Dim EPCData(NumWords - 1) As UShort

            'Set the header, sub-header, and initialize class id value.
            EPCData(0) = CUShort(Header) << 8US Or CUShort(SubHeader)

            Return EPCData
        End Function

    End Class

End Namespace
