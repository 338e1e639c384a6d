' Stand-in for the maker's RenleTro.RFID.EPCglobal.TDS library (tag data standard base classes): the
' members that CabineTRACK's parts call, written from their callers. EPC words are held most significant
' first; bit 0 is the least significant bit of the last word.
Imports System.Text

Namespace RenleTro.RFID.EPCglobal.TDS

    ''' <summary>Gen2 protocol-control (PC) word helpers.</summary>
    Public Module Functions
        ''' <summary>Separator between the parts of a tag URI.</summary>
        Public Const tdsTagUriSeparator As String = ":"

        Public Function EncodeProtocolControl(NumWords As Integer, NSIToggle As Boolean, AFI As Byte) As UShort
            Return CUShort((NumWords << 11) Or If(NSIToggle, &H100, 0) Or AFI)
        End Function
        Public Function WordsForNumBits(NumBits As Integer) As Integer
            Return (NumBits + 15) \ 16
        End Function
        Public Function GetAFIFromPC(PC As UShort) As Byte
            Return CByte(PC And &HFF)
        End Function
        Public Function GetNumWordsFromPC(PC As UShort) As Integer
            Return (PC >> 11) And &H1F
        End Function
        Public Function GetNSIToggleBitFromPC(PC As UShort) As Boolean
            Return (PC And &H100) <> 0
        End Function
    End Module

    ''' <summary>PC word and EPC words of a tag.</summary>
    Public Class EPCMemory
        Protected mProtocolControl As UShort
        Protected mEPCData As UShort()

        Protected ReadOnly Property AFI As Byte
            Get
                Return GetAFIFromPC(mProtocolControl)
            End Get
        End Property

        ''' <summary>Compares the EPC words as one unsigned number, then the PC; Nothing sorts first.</summary>
        Public Shared Function Compare(v1 As EPCMemory, v2 As EPCMemory) As Integer
            If v1 Is v2 Then Return 0
            If v1 Is Nothing Then Return -1
            If v2 Is Nothing Then Return 1
            Dim c As Integer = v1.mEPCData.Length.CompareTo(v2.mEPCData.Length)
            For i As Integer = 0 To v1.mEPCData.Length - 1
                If c = 0 Then c = v1.mEPCData(i).CompareTo(v2.mEPCData(i))
            Next
            If c = 0 Then c = v1.mProtocolControl.CompareTo(v2.mProtocolControl)
            Return Math.Sign(c)
        End Function
    End Class

    ''' <summary>A decoded tag: bit fields of the EPC words, hex and URI forms.</summary>
    Public MustInherit Class EPCEncoding
        Inherits EPCMemory

        ''' <summary>Separator that may stand between the PC hex and the EPC hex.</summary>
        Public Const ByteBase16Prefix As String = "x"

        Public Delegate Function NumericDecoderDelegate(Value As ULong) As String
        Public Delegate Function NumericEncoderDelegate(Value As String) As ULong
        Public Delegate Function DateDecoderDelegate(Value As UShort) As Date
        Public Delegate Function DateEncoderDelegate(Value As Date) As UShort

        Protected MustOverride ReadOnly Property _EncodingScheme As String
        Public MustOverride ReadOnly Property UriTagPrefix As String
        Public MustOverride Function GetEncodingString() As String

        ''' <summary>The tag URI: the encoding string, behind the URI prefix unless it is a URI already.</summary>
        Public Overridable Function GetTagUriString() As String
            Dim s As String = GetEncodingString()
            If s.StartsWith("urn:", StringComparison.OrdinalIgnoreCase) Then Return s
            Return UriTagPrefix & s
        End Function

        ''' <summary>PC and EPC words in hex, "PPPP-EEEE...", as EPCEncodingFactory.TryParse reads it.</summary>
        Public Overridable Function GetHexStringFull() As String
            Dim sb As New StringBuilder(mProtocolControl.ToString("X4") & "-")
            For Each w As UShort In mEPCData
                sb.Append(w.ToString("X4"))
            Next
            Return sb.ToString()
        End Function

        Public Overrides Function ToString() As String
            Return GetHexStringFull()
        End Function

        ''' <summary>The EPC words as bytes, most significant first.</summary>
        Public Function GetFullDataAsBytes() As Byte()
            Dim b(mEPCData.Length * 2 - 1) As Byte
            For i As Integer = 0 To mEPCData.Length - 1
                b(2 * i) = CByte(mEPCData(i) >> 8)
                b(2 * i + 1) = CByte(mEPCData(i) And &HFF)
            Next
            Return b
        End Function

        Public Function GetEPCData() As UShort()
            Return CType(mEPCData.Clone(), UShort())
        End Function

        Protected Shared Function CreateEPCDataArray(NumWords As Integer) As UShort()
            Return New UShort(NumWords - 1) {}
        End Function

        ''' <summary>Value of EPC bits MSB down to LSB.</summary>
        Protected Function GetEPCField(FieldName As String, MSB As Integer, LSB As Integer) As ULong
            If LSB < 0 OrElse LSB > MSB OrElse MSB >= mEPCData.Length * 16 OrElse MSB - LSB > 63 Then
                Throw New ArgumentOutOfRangeException(FieldName, String.Format("Bits {0}..{1} are outside the {2}-bit EPC.", MSB, LSB, mEPCData.Length * 16))
            End If
            Dim v As ULong = 0
            For i As Integer = MSB To LSB Step -1
                v = (v << 1) Or CULng((mEPCData(mEPCData.Length - 1 - i \ 16) >> (i Mod 16)) And 1)
            Next
            Return v
        End Function

        Protected Function GetEPCField(FieldName As String, MSB As Integer, LSB As Integer, MinValue As ULong, MaxValue As ULong) As ULong
            Dim v As ULong = GetEPCField(FieldName, MSB, LSB)
            If v < MinValue OrElse v > MaxValue Then Throw New EPCFieldOutOfRangeException(_EncodingScheme, FieldName, v, MinValue, MaxValue)
            Return v
        End Function

        Protected Function GetEPCField(FieldName As String, MSB As Integer, LSB As Integer, Decoder As NumericDecoderDelegate) As String
            Return Decoder(GetEPCField(FieldName, MSB, LSB))
        End Function

        Protected Function GetEPCField(FieldName As String, MSB As Integer, LSB As Integer, Decoder As DateDecoderDelegate) As Date
            Return Decoder(CUShort(GetEPCField(FieldName, MSB, LSB)))
        End Function

        Protected Function IsEPCFieldInRange(FieldName As String, MSB As Integer, LSB As Integer, MinValue As ULong, MaxValue As ULong) As Boolean
            Try
                Dim v As ULong = GetEPCField(FieldName, MSB, LSB)
                Return v >= MinValue AndAlso v <= MaxValue
            Catch
                Return False
            End Try
        End Function

        ''' <summary>Writes Value into EPC bits MSB down to LSB; the other bits stay.</summary>
        Protected Sub SetEPCField(FieldName As String, MSB As Integer, LSB As Integer, MinValue As ULong, MaxValue As ULong, Value As ULong)
            GetEPCField(FieldName, MSB, LSB) ' checks the bit range
            Dim FieldMax As ULong = If(MSB - LSB = 63, ULong.MaxValue, (1UL << (MSB - LSB + 1)) - 1UL)
            If Value < MinValue OrElse Value > MaxValue OrElse Value > FieldMax Then
                Throw New EPCFieldOutOfRangeException(_EncodingScheme, FieldName, Value, MinValue, Math.Min(MaxValue, FieldMax))
            End If
            For i As Integer = LSB To MSB
                Dim w As Integer = mEPCData.Length - 1 - i \ 16
                Dim m As UShort = CUShort(1 << (i Mod 16))
                mEPCData(w) = If(((Value >> (i - LSB)) And 1UL) <> 0, mEPCData(w) Or m, mEPCData(w) And Not m)
            Next
        End Sub

        Protected Sub SetEPCField(FieldName As String, MSB As Integer, LSB As Integer, Encoder As NumericEncoderDelegate, Value As String)
            SetEPCField(FieldName, MSB, LSB, 0UL, ULong.MaxValue, Encoder(Value))
        End Sub

        Protected Sub SetEPCField(FieldName As String, MSB As Integer, LSB As Integer, Encoder As DateEncoderDelegate, Value As Date)
            SetEPCField(FieldName, MSB, LSB, 0UL, ULong.MaxValue, Encoder(Value))
        End Sub
    End Class

    ''' <summary>A tag whose PC toggle bit is set: the PC's low byte is an AFI, the content is the maker's.</summary>
    Public MustInherit Class NonEPCTag
        Inherits EPCEncoding

        Protected Sub New()
        End Sub

        Protected Sub InitNonEPCTag(NumBits As Integer, Gen2PC As UShort, EPCData As UShort())
            If EPCData Is Nothing OrElse EPCData.Length <> WordsForNumBits(NumBits) Then
                Throw New ArgumentException(String.Format("{0} bits need {1} EPC words.", NumBits, WordsForNumBits(NumBits)), "EPCData")
            End If
            mProtocolControl = Gen2PC
            mEPCData = CType(EPCData.Clone(), UShort())
        End Sub
    End Class

    Public Class EPCUriInvalidException
        Inherits Exception
        Public Sub New(EncodingScheme As String, Uri As String)
            MyBase.New(String.Format("{0}: '{1}' is not a valid tag URI.", EncodingScheme, Uri))
        End Sub
    End Class

    Public Class EPCFieldInvalidException
        Inherits Exception
        Public Sub New(EncodingScheme As String, FieldName As String, Value As Object, Reason As String)
            MyBase.New(String.Format("{0}: {1} value '{2}' is not valid: {3}", EncodingScheme, FieldName, Value, Reason))
        End Sub
    End Class

    Public Class EPCFieldOutOfRangeException
        Inherits Exception
        Public Sub New(EncodingScheme As String, FieldName As String, Value As Object, MinValue As Object, MaxValue As Object)
            MyBase.New(String.Format("{0}: {1} value '{2}' is outside {3} to {4}.", EncodingScheme, FieldName, Value, MinValue, MaxValue))
        End Sub
    End Class

End Namespace
