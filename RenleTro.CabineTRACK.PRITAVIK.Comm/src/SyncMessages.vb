' Defines the messages exchanged with the server and its stations: a plain user record, a run
' verification carrying a run's good and bad counts, and a family of core messages that carry a
' server timestamp with an error code and text. CoreMessage holds the shared error state, which is
' set by its constructors, SetError or ClearError and read through IsError and IsTxError.
' CoreAuthResponse adds session and station identity to that state, while CoreResponse adds
' nothing and serves as a bare status reply. RunVerification travels as a data contract or as XML
' through XmlHelper.
Imports System.ComponentModel
Imports System.Data.Common
Imports System.Diagnostics
Imports System.Diagnostics.CodeAnalysis
Imports System.Net.Security
Imports System.Runtime.Serialization
Imports System.ServiceModel
Imports System.ServiceModel.Channels
Imports System.ServiceModel.Description
Imports System.ServiceModel.Dispatcher
Imports System.Xml
Imports System.Xml.Serialization

Imports RenleTro.Utility

''' <summary>
''' Carries no serialization attributes, unlike the other classes here; it is only a holder of
''' public fields.
''' </summary>
Public Class PRITAVIKUser
    Public EmployeeNumber As Int32
    Public EmployeeName As String
    Public Status As String
    Public Shift As String
    Public KRCD As String
    Public CreateDate As DateTime

    Public Sub New()
    End Sub
End Class

<Serializable> _
<DataContract()> _
Public Class RunVerification
    Inherits HostMessage

    ''' <summary>
    ''' With XmlIgnore and no DataMember, RecordId is dropped by both the XML and the data contract
    ''' forms and lives only in the in-memory object.
    ''' </summary>
    <XmlIgnore()> _
    Public RecordId As Long

    <DataMember()> _
    Public Warehouse As String
    <DataMember()> _
    Public RunNumber As String
    <DataMember()> _
    Public CreateDate As DateTime
    <DataMember()> _
    Public RunQty As Integer
    <DataMember()> _
    Public NumberGood As Integer
    <DataMember()> _
    Public NumberBad As Integer
    <DataMember()> _
    Public CreateUser As Integer

    ''' <summary>Root element name of a run verification sent as XML (what XmlSerialize writes).</summary>
    Public Const TagName As String = "RunVerification"

    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Copies each argument into its field unchanged; RecordId keeps its default of 0.
    ''' </summary>
    Public Sub New(ByVal Warehouse As String, ByVal RunNumber As String, ByVal CreateDate As DateTime, ByVal RunQty As Integer, ByVal NumGood As Integer, ByVal NumBad As Integer, ByVal CreateUser As Integer)
        MyBase.New()
        Me.Warehouse = Warehouse
        Me.RunNumber = RunNumber
        Me.CreateDate = CreateDate
        Me.RunQty = RunQty
        Me.NumberGood = NumGood
        Me.NumberBad = NumBad
        Me.CreateUser = CreateUser
    End Sub



    ''' <summary>
    ''' Fixes the serialized type to RunVerification, and RecordId is left out because of its
    ''' XmlIgnore.
    ''' </summary>
    Public Overrides Function XmlSerialize() As String
        Return XmlHelper.XmlSerialize(Of RunVerification)(Me)
    End Function
    ''' <summary>
    ''' Shared counterpart of XmlSerialize; since RecordId is never written to XML, it comes back as
    ''' 0 in the result.
    ''' </summary>
    Public Shared Function Deserialize(ByVal XmlText As String) As RunVerification
        Return XmlHelper.XmlDeserialize(Of RunVerification)(XmlText)
    End Function

#Region "ToString"

    Public Overrides Function ToString() As String
        ' Puts one field per line, and CreateDate is formatted with the current culture's default
        ' date format.
        Return String.Format("Warehouse: {0}" + ControlChars.NewLine + "RunNumber: {1}" + ControlChars.NewLine + "CreateDate: {2}" + ControlChars.NewLine + "RunQty: {3}" + ControlChars.NewLine + "NumberGood: {4}" + ControlChars.NewLine + "NumberBad: {5}" + ControlChars.NewLine + "CreateUser: {6}", _
                             Me.Warehouse, Me.RunNumber, Me.CreateDate, Me.RunQty.ToString(), Me.NumberGood.ToString(), Me.NumberBad.ToString(), CreateUser.ToString())
    End Function

#End Region
End Class

#Region "Auth and Core messages"
<Serializable> _
<CLSCompliant(False)> _
<DebuggerDisplay("{ToString(),nq}")> _
<DataContract()> _
Public MustInherit Class CoreMessage

    ''' <summary>When this object was created in server</summary>
    <DataMember(IsRequired:=True, Order:=0)> _
    Public CurrentTime As DateTime

    ''' <summary>
    ''' IsRequired makes the data contract serializer reject an incoming message that lacks this
    ''' element, and the same holds for ErrMsg.
    ''' </summary>
    <DataMember(IsRequired:=True, Order:=1)> _
    Public ErrCode As ErrorCode

    <DataMember(IsRequired:=True, Order:=2)> _
    Public ErrMsg As String

    ''' <summary>
    ''' Prefix of the root element names of the XML messages a station sends over its link (empty, so
    ''' the TagObservation and RunVerification roots stay those their XmlSerialize writes), and the
    ''' XPaths of the values in the status message (root StationStatus.TagName) and the disarm message
    ''' (root TagObservation.TagDisarmName).
    ''' </summary>
    Public Const TagName As String = ""
    ''' <summary>
    ''' Each path begins with //, so it matches the named element at any depth of the message
    ''' document.
    ''' </summary>
    Public Const TagStnUpTime As String = "//UpTime"
    Public Const TagStnIsEnabled As String = "//IsEnabled"
    Public Const TagStnIsRunning As String = "//IsRunning"
    Public Const TagReaderIsOnLine As String = "//ReaderIsOnLine"
    Public Const TagObsTimeDelta As String = "//TimeDelta"
    Public Const TagObsEpc As String = "//EPCData"
    Public Const TagStnName As String = "//StationName"
    Public Const TagReaderId As String = "//ReaderId"
    Public Const TagReaderAntenna As String = "//Antenna"


    ''' <summary>
    ''' Initializes a new instance of the Message
    ''' </summary>
    Public Sub New()
        ' Stamps local time rather than UTC and starts in the success state with an empty message
        ' instead of Nothing.
        Me.CurrentTime = DateTime.Now
        Me.ErrCode = ErrorCode.Success
        Me.ErrMsg = ""
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the Message
    ''' </summary>
    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        ' Chains to the default constructor so CurrentTime is still stamped before the error
        ' fields are replaced.
        Me.New()
        Me.ErrCode = ErrCode
        Me.ErrMsg = ErrMsg
    End Sub

    ''' <summary>
    ''' Copies the source's timestamp too, so the new message keeps the original creation time.
    ''' </summary>
    Public Sub New(ByVal Msg As CoreMessage)
        Me.CurrentTime = Msg.CurrentTime
        Me.ErrCode = Msg.ErrCode
        Me.ErrMsg = Msg.ErrMsg
    End Sub

    ''' <summary>
    ''' Leaves CurrentTime untouched, whereas ClearError restamps it.
    ''' </summary>
    Public Sub SetError(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        Me.ErrCode = ErrCode
        Me.ErrMsg = ErrMsg
    End Sub

    Public Sub ClearError()
        Me.CurrentTime = DateTime.Now
        Me.ErrCode = ErrorCode.Success
        Me.ErrMsg = ""
    End Sub

    Public ReadOnly Property IsError() As Boolean
        Get
            Return Me.ErrCode <> ErrorCode.Success
        End Get
    End Property

    Public ReadOnly Property IsTxError() As Boolean
        Get
            ' Depends on the numeric order of ErrorCode: any value at or above TxError counts, so
            ' a code that is not Success but lies below TxError makes IsError true and IsTxError
            ' false.
            Return Me.ErrCode >= ErrorCode.TxError
        End Get
    End Property


#Region "ToString"

    Public Overrides Function ToString() As String
        Return String.Format("Error: {0}, {1}", Me.ErrCode.ToString(), Me.ErrMsg)
    End Function

#End Region

End Class

<Serializable> _
<CLSCompliant(False)> _
<DebuggerDisplay("{ToString(),nq}")> _
<DataContract()> _
Public Class CoreAuthResponse
    Inherits CoreMessage

    ''' <summary>Authentication token, the current session should be cleared 
    ''' if the AuthToken is not valid or invalid</summary>
    <DataMember(IsRequired:=True, Order:=0)> _
    Public AuthToken As String
    <DataMember(IsRequired:=True, Order:=1)> _
    Public [Name] As String
    <DataMember(IsRequired:=True, Order:=2)> _
    Public [Description] As String
    <DataMember(IsRequired:=True, Order:=3)> _
    Public IPAddress As String
    <DataMember(IsRequired:=True, Order:=4)> _
    Public StationAlias As String

    ''' <summary>
    ''' Without IsRequired, a response missing StationId or PlantCode still deserializes, leaving
    ''' the field at 0.
    ''' </summary>
    <DataMember(Order:=5)> _
    Public StationId As Int32
    <DataMember(Order:=6)> _
    Public PlantCode As Int32

#Region "Constructor"

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

    ''' <summary>
    ''' Keeps the success state and the current time; the name, description, address and alias stay
    ''' Nothing.
    ''' </summary>
    Public Sub New(ByVal AuthToken As String)
        MyBase.New()
        Me.AuthToken = AuthToken
    End Sub

#End Region

#Region "ToString"

    Public Overrides Function ToString() As String
        ' An error response shows only the code and message, and a successful one shows only the
        ' token, never the station fields.
        If (Me.IsError) Then
            Return String.Format("Error: {0}, {1}", Me.ErrCode, Me.ErrMsg)
        End If

        Return String.Format("AuthToken: {0}", Me.AuthToken)
    End Function

#End Region

End Class

<Serializable> _
<DataContract()> _
<CLSCompliant(False)> _
<DebuggerDisplay("{ToString(),nq}")> _
Public Class CoreResponse
    Inherits CoreMessage

    Public Sub New()
        MyBase.New()
    End Sub

    Public Sub New(ByVal ErrCode As ErrorCode, ByVal ErrMsg As String)
        MyBase.New(ErrCode, ErrMsg)
    End Sub

#Region "ToString"

    ''' <summary>
    ''' Matches CoreMessage's format because this class adds no fields of its own.
    ''' </summary>
    Public Overrides Function ToString() As String
        Return String.Format("Error: {0}, {1}", Me.ErrCode.ToString(), Me.ErrMsg)
    End Function

#End Region

End Class
#End Region
