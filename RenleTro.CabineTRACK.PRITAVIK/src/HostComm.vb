' Wraps a client session to the CabineTRACK XML server. Connect creates an initiator session,
' starts it and opens one channel, and these two fields are the state every other method shares.
' Each send method builds an XML string and passes it to ProcessRequest, which sends it on that
' channel and waits for a reply. Sends return False until Connect has succeeded. A failed send or
' a timed-out reply calls Disconnect.
Imports RenleTro.NAAP
Imports RenleTro.CabineTRACK.PRITAVIK.Comm
Imports RenleTro.Logger
Imports System.Xml
Imports System.Text

''' <summary>
''' Class used to interface with the CabineTRACK XML Server
''' </summary>
Friend Class HostComm

#Region "Public Interface"
    'Returns True when successfully connected to the server
    Public ReadOnly Property IsConnected() As Boolean
        Get
            ' True only while a session object exists and reports itself connected.
            Return _session IsNot Nothing AndAlso _session.IsConnected()
        End Get
    End Property

#End Region

#Region "Constructors"
    Public Sub New(ByVal hostname As String, ByVal port As Integer)
        _hostname = hostname
        _port = port
    End Sub
#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Initiates the network connection
    ''' </summary>
    Public Sub Connect()

        ' A live session is kept as it is, so calling Connect twice opens no second channel.
        If (IsConnected()) Then
            Return
        End If

        ' A session that still exists but is no longer connected is closed before it is replaced.
        If (_session IsNot Nothing) Then
            _session.Close()
        End If

        _session = Session.CreateInitiator(_hostname, _port)
        ' If CreateInitiator gives Nothing, Connect returns with IsConnected still False, and
        ' later sends return False.
        If (_session Is Nothing) Then
            Return
        End If

        ' The handlers are attached before Start, so events raised while the session starts reach
        ' them.
        AddHandler _session.Closed, AddressOf SessionClosedHandler
        AddHandler _session.ChannelStarted, AddressOf ChannelStartedHandler
        AddHandler _session.ChannelClosed, AddressOf ChannelClosedHandler

        _session.Start()
        ' Waits 200 ms after Start before StartChannel is called.
        System.Threading.Thread.Sleep(200)

        ' Nothing when the session went down meanwhile (a Core that refused the station).
        _channel = _session.StartChannel()
        If (_channel IsNot Nothing) Then AddHandler _channel.MSGReceived, AddressOf MsgReceived

    End Sub

    ''' <summary>
    ''' Stops the network connection
    ''' </summary>
    Public Sub Disconnect()

        ' Tears down only a connected session, removing the same handlers Connect added. The
        ' fields keep their references, so the next Connect closes this old session again before
        ' replacing it.
        If (IsConnected()) Then
            RemoveHandler _channel.MSGReceived, AddressOf MsgReceived
            _channel.Close()

            RemoveHandler _session.Closed, AddressOf SessionClosedHandler
            RemoveHandler _session.ChannelStarted, AddressOf ChannelStartedHandler
            RemoveHandler _session.ChannelClosed, AddressOf ChannelClosedHandler

            _session.Close()
        End If


    End Sub

    ''' <summary>
    ''' Encodes and sends the timespan to the server
    ''' </summary>
    Public Function SendTimeSpan(ByVal span As TimeSpan, ByVal _
                                 verifyUserID As Boolean, ByVal verifyPassword As Boolean, _
                                 ByVal verifyWP As Boolean) As Boolean

        If (Not IsConnected()) Then
            Return False
        End If

        Dim sb As New StringBuilder
        Dim settings As XmlWriterSettings = New XmlWriterSettings()
        settings.Encoding = Encoding.UTF8

        Dim writer As XmlWriter = XmlWriter.Create(sb, settings)
        writer.WriteStartElement("isVerified")
        ' TimeSpan.ToString gives "01:30:00" for 90 minutes, and the Boolean values are written as
        ' "True" or "False".
        writer.WriteElementString("timespan", span.ToString())
        writer.WriteElementString("verifyUserId", verifyUserID.ToString())
        writer.WriteElementString("verifyPassword", verifyPassword.ToString())
        writer.WriteElementString("verifyWP", verifyWP.ToString())
        writer.WriteEndElement()
        writer.Close()

        Dim xml As String = sb.ToString()

        Dim reply As String = Nothing

        ' The return value is ignored, and success depends only on the ByRef reply.
        ProcessRequest(xml, reply)

        Return (reply IsNot Nothing)

    End Function

    ''' <summary>
    ''' Sends the station status in the form the Core's StationControl reads: root element
    ''' CoreMessage.TagName &amp; StationStatus.TagName, one element per value at the XPaths
    ''' CoreMessage.TagStnUpTime, TagStnIsEnabled, TagStnIsRunning and TagReaderIsOnLine.
    ''' </summary>
    Public Function Heartbeat(ByVal UpTime As TimeSpan, ByVal IsEnabled As Boolean, ByVal IsRunning As Boolean, ByVal ReaderOnLine As Boolean) As Boolean
        ' XElement writes Boolean content in XML form, so a True value becomes "true", unlike the
        ' "True" written by SendTimeSpan.
        Dim Status As New XElement(CoreMessage.TagName & StationStatus.TagName,
                                   New XElement("UpTime", UpTime.ToString()),
                                   New XElement("IsEnabled", IsEnabled),
                                   New XElement("IsRunning", IsRunning),
                                   New XElement("ReaderIsOnLine", ReaderOnLine))
        Return SendXml(Status.ToString())
    End Function

    Public Function SendObservation(ByVal observation As TagObservation) As Boolean
        ' The observation supplies its own XML, which is sent unchanged through SendXml.
        Return SendXml(observation.XmlSerialize())
    End Function

    Public Function SendVerification(ByVal verification As RunVerification) As Boolean
        Return SendXml(verification.XmlSerialize())
    End Function

    ''' <summary>
    ''' Sends the serialized XML object to the server.
    ''' </summary>
    Public Function SendXml(ByVal xml As String) As Boolean
        If (Not IsConnected()) Then
            Return False
        End If

        Dim reply As String = Nothing

        ProcessRequest(xml, reply)
        Return (reply IsNot Nothing)

    End Function

    ''' <summary>
    ''' Returns the same string it stores in responseXml: the reply payload, or Nothing when no
    ''' payload arrives.
    ''' </summary>
    Public Function ProcessRequest(ByVal xml As String, _
                                   ByRef responseXml As String) As String

        Dim reply As New Reply()
        ' A send that fails disconnects and returns before responseXml is touched, so callers
        ' start it at Nothing.
        If (Not _channel.SendMSG(xml, reply)) Then
            Disconnect()
            Return Nothing
        End If

        responseXml = Nothing
        ' Waits up to 2000 ms. A timeout disconnects, while a reply without a payload is only
        ' logged and the connection stays up.
        If (reply.WaitForReply(2000, False)) Then

            If (reply.Payload IsNot Nothing) Then
                responseXml = reply.Payload
            Else
                AppLogger.LogMsg(LogLevel.Error, "No response reveived")
            End If

        Else
            Disconnect()
            AppLogger.LogMsg(LogLevel.Error, "No response reveived")
        End If

        Return responseXml

    End Function

#End Region

#Region "Private Variables"
    Private _hostname As String
    Private _port As Integer
    Private _session As Session
    Private _channel As Channel
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' The handler bodies are empty, and they exist so Connect and Disconnect can add and remove
    ''' matching handlers.
    ''' </summary>
    Private Sub SessionClosedHandler(ByVal session As Session)

    End Sub

    Private Sub ChannelStartedHandler(ByVal channel As Channel)

    End Sub

    Private Sub ChannelClosedHandler(ByVal channel As Channel)

    End Sub

    Private Sub MsgReceived(ByVal channel As Channel, ByVal msg As Message)

    End Sub
#End Region


End Class
