Imports System.Runtime.Serialization

''' <summary>Base class of the messages for the host; each message serializes itself as Xml.</summary>
<DataContract(), _
 Serializable(), _
 DebuggerDisplay("{ToString(),nq}")> _
Public MustInherit Class HostMessage
    ''' <summary>Array of message types that can be deserialized (via Xml) into the actual message.</summary>
    Protected Shared ReadOnly ConcreteMessageTypes As Type() = {GetType(Comm.TagObservation), _
                                                                GetType(Comm.StationStatusResponse)}

    ''' <summary>Generic ctor.</summary>
    Protected Sub New()
    End Sub

    ''' <summary>
    ''' The Static local is kept per instance in a non-shared member, so each object looks up its
    ''' class name once and then reuses it.
    ''' </summary>
    Public ReadOnly Property MessageName As String
        Get
            Static c_Value As String = Nothing
            If c_Value Is Nothing Then c_Value = Utility.XmlHelper.GetClassName(Me)
            Return c_Value
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return MessageName
    End Function

    ''' <summary>Deserialize the TObj type object from the given Xml string.</summary>
    Public Shared Function XmlDeserialize(Of TObj As {HostMessage, New})(ByVal XmlString As String) As TObj
        ' A Nothing XmlString makes StringReader throw ArgumentNullException before any parsing.
        Return Utility.XmlHelper.XmlDeserialize(Of TObj)(New System.IO.StringReader(XmlString))
    End Function

    ''' <summary>Try deserializing the TObj type object from the given Xml string. No exceptions are thrown and
    ''' Nothing (or null) is always returned if an error occurs (e.g. XML is not for the given object).</summary>
    Public Shared Function TryXmlDeserialize(Of TObj As {HostMessage, New})(ByVal XmlString As String) As TObj
        Try
            ' Every exception becomes Nothing, so malformed Xml and Xml for another message type
            ' look the same to the caller.
            Return XmlDeserialize(Of TObj)(XmlString)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>Deserialize the Xml text into an object of one of the HostMessage types.
    ''' Returns Nothing if the Xml text can't be deserialized as one of the HostMessage types.</summary>
    Public Shared Function XmlDeserialize(ByVal XmlText As String) As HostMessage
        ' Types are tried in array order and the first that deserializes wins, so Xml fitting
        ' several types becomes the earlier one. Any failure, including the cast, moves on to the
        ' next type; no match returns Nothing.
        For Each theType In ConcreteMessageTypes
            Try
                Return DirectCast(Utility.XmlHelper.XmlDeserialize(XmlText, theType), HostMessage)
            Catch
                Continue For
            End Try
        Next
        Return Nothing
    End Function

    ''' <summary>Try deserializing the Xml text into an object of one of the HostMessage types. No exceptions are thrown and
    ''' Nothing (or null) is always returned if an error occurs (e.g. XML is not for the given object).</summary>
    Public Shared Function TryXmlDeserialize(ByVal XmlText As String) As HostMessage
        Try
            Return XmlDeserialize(XmlText)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public MustOverride Function XmlSerialize() As String

End Class

<Serializable()> _
<DataContract()> _
<CLSCompliant(False)> _
<DebuggerDisplay("{ToString(),nq}")> _
Public Class TagObservation : Inherits HostMessage
    ''' <summary>
    ''' XmlIgnore keeps these out of the Xml, and with no DataMember they are also left out of the
    ''' data contract.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> Public RecordId As Long

    <Xml.Serialization.XmlIgnore()> _
    Public PostCode As Integer

    ''' <summary>
    ''' Order 1 is taken by the EPCData property below.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=0)> Public Timestamp As Date
    <DataMember(IsRequired:=True, Order:=2)> Public StationName As String
    <DataMember(IsRequired:=True, Order:=3)> Public ReaderId As Integer
    <DataMember(IsRequired:=True, Order:=4)> Public Antenna As Integer
    <DataMember(IsRequired:=True, Order:=5)> Public ObsType As ObservationType
    <DataMember(IsRequired:=True, Order:=6)> Public RunNumber As String
    <DataMember(Order:=7)> Public Warehouse As String
    <DataMember(Order:=8)> Public RsnCode As Char
    <DataMember(Order:=9)> Public UserId As String

    ''' <summary>Root element names of an observation sent as XML (what XmlSerialize writes) and of a disarm message.</summary>
    Public Const TagName As String = "TagObservation"
    Public Const TagDisarmName As String = "TagDisarm"

    Protected mEPCData As String
    Protected mTagId As RFID.EPCglobal.TDS.EPCEncoding

    ''' <summary>
    ''' Each declared value except Unknown maps to one letter in ObservationTypeToChar and back in
    ''' SetObsType.
    ''' </summary>
    Public Enum ObservationType
        Unknown = 0
        Initialize = 1
        FailedTag = 2
        Visibility = 3
        Modified = 4
        Scrap = 5
        Repair = 6
        LongTermRepair = 7
        PalletItemAdd = 8
        ''' <summary>A tag seen by a station's arm/disarm reader (letter W).</summary>
        ArmDisarm = Integer.MaxValue
    End Enum

    ''' <summary>Generic Ctor.</summary>
    Public Sub New()
    End Sub
    Public Sub New(ByVal Timestamp As Date, ByVal EPCData As String,
                   ByVal StationName As String, ByVal ReaderId As Integer, ByVal Antenna As Integer, ByVal ObsType As ObservationType)
        Me.Timestamp = Timestamp
        Me.EPCData = EPCData
        Me.StationName = StationName
        Me.ReaderId = ReaderId
        Me.Antenna = Antenna
        Me.ObsType = ObsType
    End Sub
    Public Sub New(ByVal Timestamp As Date, ByVal TagId As RFID.EPCglobal.TDS.EPCEncoding,
                   ByVal StationName As String, ByVal ReaderId As Integer, ByVal Antenna As Integer, ByVal ObsType As ObservationType)
        Me.Timestamp = Timestamp
        Me.TagId = TagId
        Me.StationName = StationName
        Me.ReaderId = ReaderId
        Me.Antenna = Antenna
        Me.ObsType = ObsType
    End Sub

    <DataMember(IsRequired:=True, Order:=1)> _
    Public Property EPCData As String
        Get
            Return mEPCData
        End Get
        Set(ByVal value As String)
            ' TagId is cleared first so no earlier tag survives. Passing the TagId property ByRef
            ' makes VB write TryParse's result back through its setter, even on failure. On
            ' success that setter stores the tag's full hex string as EPCData, which may differ
            ' from value. On failure mEPCData is assigned after the copy-back, so the raw text is
            ' kept.
            If value IsNot Nothing Then
                Me.TagId = Nothing
                If RFID.EPCglobal.TDS.EPCEncodingFactory.TryParse(value, Me.TagId) Then Return
                mEPCData = value
            Else
                mEPCData = Nothing
                mTagId = Nothing
            End If
        End Set
    End Property

    ''' <summary>The instantiated EPC tag. Setting it also sets EPCData to the tag's full hex string.</summary>
    <Xml.Serialization.XmlIgnore()> Public Property TagId As RFID.EPCglobal.TDS.EPCEncoding
        Get
            Return mTagId
        End Get
        Set(ByVal value As RFID.EPCglobal.TDS.EPCEncoding)
            ' Nothing clears both fields together, so EPCData does not keep text from a previous
            ' tag.
            If value IsNot Nothing Then
                mTagId = value
                mEPCData = mTagId.GetHexStringFull
                Return
            End If
            mTagId = Nothing
            mEPCData = Nothing
        End Set
    End Property

    <Xml.Serialization.XmlIgnore()> Public ReadOnly Property CALVENEXTag As CabineTRACK.CALVENEX.IAWCTag
        Get
            ' Nothing when there is no tag or when the tag does not implement IAWCTag.
            Return TryCast(TagId, CabineTRACK.CALVENEX.IAWCTag)
        End Get
    End Property

    ''' <summary>
    ''' Exposed to the Xml serializer as element TagId.
    ''' </summary>
    <Xml.Serialization.XmlElement("TagId")> Protected Property XmlTagId As String
        Get
            Return mTagId.ToString
        End Get
        Set(ByVal Token As String)
            ' Writes the field directly and bypasses the TagId setter, so EPCData is not refreshed
            ' from the parsed tag; mTagId ends up as whatever TryParse outputs.
            mTagId = Nothing
            RFID.EPCglobal.TDS.EPCEncodingFactory.TryParse(Token, Me.mTagId)
        End Set
    End Property

    ''' <summary>Returns the Uri String if it's a tag ID,
    ''' otherwise returns EPCData.</summary>
    Public ReadOnly Property TagAsString As String
        Get
            If mTagId IsNot Nothing Then
                Return Me.mTagId.GetTagUriString
            Else
                Return Me.mEPCData
            End If
        End Get
    End Property

    Public ReadOnly Property ObsTypeAsString As String
        Get
            Return ObservationTypeToChar(Me.ObsType)
        End Get
    End Property

    ''' <summary>
    ''' Integer.MaxValue is not an enum member but maps to W; Unknown and any other undeclared value
    ''' give ?.
    ''' </summary>
    Public Shared Function ObservationTypeToChar(ByVal ObsType As ObservationType) As Char
        Select Case ObsType
            Case ObservationType.Initialize : Return "I"c
            Case ObservationType.FailedTag : Return "F"c
            Case ObservationType.Visibility : Return "V"c
            Case ObservationType.Modified : Return "M"c
            Case ObservationType.Scrap : Return "S"c
            Case ObservationType.Repair : Return "R"c
            Case ObservationType.LongTermRepair : Return "L"c
            Case ObservationType.PalletItemAdd : Return "P"c
            Case Else
                If ObsType = Integer.MaxValue Then Return "W"c
                Return "?"c
        End Select
    End Function
    ''' <summary>
    ''' Matching is case-sensitive. W, ? and any other letter become Unknown, so W does not
    ''' round-trip.
    ''' </summary>
    Public Sub SetObsType(ByVal value As Char)
        Select Case value
            Case "I"c : Me.ObsType = ObservationType.Initialize
            Case "F"c : Me.ObsType = ObservationType.FailedTag
            Case "V"c : Me.ObsType = ObservationType.Visibility
            Case "M"c : Me.ObsType = ObservationType.Modified
            Case "S"c : Me.ObsType = ObservationType.Scrap
            Case "R"c : Me.ObsType = ObservationType.Repair
            Case "L"c : Me.ObsType = ObservationType.LongTermRepair
            Case "P"c : Me.ObsType = ObservationType.PalletItemAdd
            Case Else
                Me.ObsType = ObservationType.Unknown
        End Select
    End Sub

    ''' <summary>
    ''' Fields are copied directly so the setters do not re-parse, and the clone shares the same
    ''' TagId instance.
    ''' </summary>
    Public Function Clone() As TagObservation
        Return New TagObservation With { _
            .Timestamp = Me.Timestamp, _
            .mEPCData = Me.mEPCData, _
            .mTagId = Me.mTagId, _
            .StationName = Me.StationName, _
            .ReaderId = Me.ReaderId, _
            .Antenna = Me.Antenna, _
            .ObsType = Me.ObsType, _
            .RunNumber = Me.RunNumber, _
            .Warehouse = Me.Warehouse, _
            .UserId = Me.UserId, _
            .RsnCode = Me.RsnCode, _
            .RecordId = Me.RecordId, _
            .PostCode = Me.PostCode}
    End Function

    Public Overrides Function XmlSerialize() As String
        Return Utility.XmlHelper.XmlSerialize(Of TagObservation)(Me)
    End Function
    Public Shared Shadows Function Deserialize(ByVal XmlText As String) As TagObservation
        Return Utility.XmlHelper.XmlDeserialize(Of TagObservation)(XmlText)
    End Function

    Public Overrides Function ToString() As String
        ' Prints Stn=StationName:ObsType:Antenna followed by ReaderId, and RSN shows RunNumber;
        ' Warehouse and UserId are passed but not printed.
        Return String.Format("{0} {1} Stn={2}:{5}:{4} {3} RSN={6}",
                             Me.Timestamp, Me.TagAsString, Me.StationName, Me.ReaderId, Me.Antenna, Me.ObsType, Me.RunNumber, Me.Warehouse, Me.UserId)
    End Function
End Class

''' <summary>A station status answer from the host (one of the types HostMessage.XmlDeserialize tries).</summary>
<Serializable(), DataContract()> _
Public Class StationStatusResponse : Inherits HostMessage
    Public Overrides Function XmlSerialize() As String
        Return Utility.XmlHelper.XmlSerialize(Of StationStatusResponse)(Me)
    End Function
End Class
