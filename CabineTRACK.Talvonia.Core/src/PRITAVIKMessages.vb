Imports System.Net
Imports System.Net.Sockets
Imports System.Xml
Imports RenleTro.CabineTRACK.PRITAVIK.Comm.UI

Namespace CabineTRACK.Talvonia.Core

''' <summary>
''' StationCommNAAPv2 uses RenleTro.NAAP to handle station communications. Messages come on
''' channel 1; each gets a reply with the Core's time before it is handed on.
''' </summary>
Public Class StationCommNAAPv2
    Inherits StationComm

    Protected mSession As RenleTro.NAAP.Session
    Protected mChannel As RenleTro.NAAP.Channel

    ''' <summary>
    ''' Session must not be Nothing; its Closed and channel events are wired here, so the channel is
    ''' tracked from its start even before Start is called.
    ''' </summary>
    Public Sub New(ByVal Session As RenleTro.NAAP.Session)
        If Session Is Nothing Then Throw New ArgumentNullException("Session")

        mSession = Session
        AddHandler mSession.Closed, AddressOf mSession_Closed
        AddHandler mSession.ChannelStarted, AddressOf mSession_ChannelStarted
        AddHandler mSession.ChannelClosed, AddressOf mSession_ChannelClosed
    End Sub

    Public Overrides ReadOnly Property IsConnected As Boolean
        Get
            ' Shutdown sets mSession to Nothing, so this stays False after a shutdown without
            ' asking the session.
            Return mSession IsNot Nothing AndAlso mSession.IsConnected
        End Get
    End Property

    Public Overrides ReadOnly Property RemoteEndPoint As System.Net.IPEndPoint
        Get
            Return If(mSession Is Nothing, Nothing, mSession.RemoteEndPoint)
        End Get
    End Property

    Public Overrides Sub Start()
        ' After Shutdown mSession is Nothing, so a shut-down instance cannot be started again and
        ' throws here.
        If mSession Is Nothing Then Throw New ArgumentNullException("Session")
        mSession.Start()
    End Sub

    Public Overrides Sub Shutdown()
        If mSession IsNot Nothing Then
            ' Closing the session and clearing both fields makes a second Shutdown do nothing, and
            ' makes SendMSG return False from then on.
            mSession.Close()
            mSession = Nothing
        End If
        mChannel = Nothing
    End Sub

    ''' <summary>Sends a ping; True when the station answered.</summary>
    Public Overrides Function StatusPing() As Boolean
        ' The reply text is not inspected; only whether SendMSG succeeded decides the result.
        If Not IsConnected Then Return False
        Dim RPYPayload As String = Nothing
        Return SendMSG("<ping/>", RPYPayload)
    End Function

    Protected Sub mSession_Closed(ByVal Session As RenleTro.NAAP.Session)
    End Sub

    Protected Sub mSession_ChannelStarted(ByVal Channel As RenleTro.NAAP.Channel)
        ' Only channel 1 carries messages; any other channel is ignored and never stored in
        ' mChannel.
        If Channel.Number = 1 Then
            mChannel = Channel
            AddHandler Channel.MSGReceived, AddressOf mChannel_MSGReceived
        End If
    End Sub

    Protected Sub mSession_ChannelClosed(ByVal Channel As RenleTro.NAAP.Channel)
        If Channel.Number = 1 Then
            ' The closed notice goes out before the handler is removed and mChannel is cleared, so
            ' SendMSG keeps the channel until this handler has run.
            OnConnectionClosed()
            RemoveHandler Channel.MSGReceived, AddressOf mChannel_MSGReceived
            mChannel = Nothing
        End If
    End Sub

    Protected Sub mChannel_MSGReceived(ByVal Channel As RenleTro.NAAP.Channel, ByVal Msg As RenleTro.NAAP.Message)
        ' The reply is sent before the payload is handed on, so the station is answered even if
        ' handling throws. The time is local, month/day/year on a 12-hour clock with milliseconds
        ' and AM/PM; the "/" and AM/PM marks follow the current culture.
        Msg.SendRPY("<dt>" & Now.ToString("MM/dd/yyyy hh:mm:ss.fff tt") & "</dt>")
        OnDataReceived(Msg.Payload)
    End Sub

    ''' <summary>
    ''' False when the message could not be sent or no reply came in 30 s (logged; RPYPayload
    ''' stays Nothing).
    ''' </summary>
    Protected Function SendMSG(ByVal MSGPayload As String, ByRef RPYPayload As String) As Boolean
        ' Cleared first so that every False return leaves RPYPayload as Nothing.
        RPYPayload = Nothing
        ' Before channel 1 has started, or after Shutdown, nothing can be sent.
        If mChannel Is Nothing OrElse mSession Is Nothing Then Return False

        Dim Reply As New RenleTro.NAAP.Reply()
        If Not mChannel.SendMSG(MSGPayload, Reply) Then Return False
        If Reply.WaitForReply(30000, False) Then
            RPYPayload = Reply.Payload
            ' A reply that arrives with no payload is logged but still returns True.
            If RPYPayload Is Nothing Then RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Warning, "Waiting for reply - Timeout")
        Else
            RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Warning, "SendMSG failed - Timeout waiting for reply")
            Return False
        End If
        Return True
    End Function
End Class

''' <summary>
''' StationCommXml uses an XmlConnection to handle the legacy XML stations. Every packet is
''' acknowledged; MSG packets are handed on.
''' </summary>
Public Class StationCommXml
    Inherits StationComm

    Protected mXmlComm As XmlConnection

    Public Sub New(ByVal Socket As System.Net.Sockets.Socket)
        ' The connection takes over the socket; the handlers are attached before Start, so no
        ' packet or close is missed.
        mXmlComm = New XmlConnection(Socket)
        AddHandler mXmlComm.SocketClosed, AddressOf mXmlComm_SocketClosed
        AddHandler mXmlComm.DataReceived, AddressOf mXmlComm_DataReceived
    End Sub

    Public Overrides ReadOnly Property IsConnected As Boolean
        Get
            Return mXmlComm IsNot Nothing AndAlso mXmlComm.IsConnected
        End Get
    End Property

    Public Overrides ReadOnly Property RemoteEndPoint As System.Net.IPEndPoint
        Get
            Return If(mXmlComm Is Nothing, Nothing, mXmlComm.RemoteEndPoint)
        End Get
    End Property

    Public Overrides Sub Start()
        mXmlComm.Start()
    End Sub

    Public Overrides Sub Shutdown()
        ' Closing the stream also closes the socket, which ends the reader thread and leads to
        ' SocketClosed and OnConnectionClosed.
        mXmlComm.Shutdown()
    End Sub

    Protected Sub mXmlComm_SocketClosed(ByVal XmlConn As XmlConnection)
        OnConnectionClosed()
    End Sub

    Protected Sub mXmlComm_DataReceived(ByVal XmlConn As XmlConnection, ByVal RxPkt As XmlConnection.RxPacket)
        ' Every packet is acknowledged with its own seq, whatever its type; only MSG packets are
        ' passed on.
        mXmlComm.SendAck(RxPkt.SeqNum)
        If RxPkt.Type = "MSG" Then OnDataReceived(RxPkt.Payload)
    End Sub
End Class

''' <summary>
''' The legacy XML station link over a TCP socket. Each packet is one element
''' &lt;pkt seq="n" type="MSG"&gt;text&lt;/pkt&gt; whose text is the message; an acknowledgement is
''' &lt;pkt seq="n" type="ACK"/&gt;. A reader thread raises DataReceived per packet and SocketClosed
''' when the link ends.
''' </summary>
Public Class XmlConnection
    Public Class RxPacket
        Public SeqNum As Integer
        Public Type As String
        Public Payload As String
    End Class

    Public Delegate Sub SocketClosedEventHandler(ByVal XmlConn As XmlConnection)
    Public Delegate Sub DataReceivedEventHandler(ByVal XmlConn As XmlConnection, ByVal RxPkt As RxPacket)
    Public Event SocketClosed As SocketClosedEventHandler
    Public Event DataReceived As DataReceivedEventHandler

    Protected mSocket As Socket
    Protected mStream As NetworkStream
    Protected mRemoteEndPoint As IPEndPoint

    Public Sub New(ByVal Socket As Socket)
        mSocket = Socket
        ' Kept at construction so it stays readable after the socket closes; TryCast gives Nothing
        ' for an endpoint that is not IP.
        mRemoteEndPoint = TryCast(Socket.RemoteEndPoint, IPEndPoint)
        ' True makes the stream own the socket, so closing the stream closes the socket.
        mStream = New NetworkStream(Socket, True)
    End Sub

    Public ReadOnly Property IsConnected As Boolean
        Get
            Return mSocket.Connected
        End Get
    End Property

    Public ReadOnly Property RemoteEndPoint As IPEndPoint
        Get
            Return mRemoteEndPoint
        End Get
    End Property

    Public Sub Start()
        ' A background thread does not keep the process alive; events are raised on this thread,
        ' not the caller's.
        Dim Reader As New Threading.Thread(AddressOf ReadPackets) With {.IsBackground = True}
        Reader.Start()
    End Sub

    Public Sub Shutdown()
        mStream.Close()
    End Sub

    Public Sub SendAck(ByVal SeqNum As Integer)
        Dim Ack() As Byte = Text.Encoding.UTF8.GetBytes(String.Format("<pkt seq=""{0}"" type=""ACK""/>", SeqNum))
        ' The lock keeps concurrent writes to the stream from interleaving their bytes.
        SyncLock mStream
            mStream.Write(Ack, 0, Ack.Length)
        End SyncLock
    End Sub

    Private Sub ReadPackets()
        Dim Pkt As RxPacket = Nothing
        Try
            ' Fragment conformance allows any number of top-level pkt elements, so one reader
            ' parses the whole stream in turn.
            Using Reader As XmlReader = XmlReader.Create(mStream, New XmlReaderSettings With {.ConformanceLevel = ConformanceLevel.Fragment})
                While Reader.Read()
                    If Reader.Depth = 0 AndAlso Reader.NodeType = XmlNodeType.Element Then
                        ' A missing seq converts to 0, while a non-numeric one throws and ends the
                        ' link through the Catch.
                        Pkt = New RxPacket With {.SeqNum = CInt(Reader.GetAttribute("seq")), .Type = Reader.GetAttribute("type"), .Payload = ""}
                        ' An empty element yields no EndElement node, so it is raised at once with
                        ' an empty payload.
                        If Reader.IsEmptyElement Then RaiseEvent DataReceived(Me, Pkt)
                    ElseIf Reader.Depth = 1 AndAlso (Reader.NodeType = XmlNodeType.Text OrElse Reader.NodeType = XmlNodeType.CDATA) Then
                        ' Text and CDATA pieces are joined, so ab<![CDATA[c]]> gives "abc"; text
                        ' inside nested elements (depth 2) and whitespace-only nodes are not
                        ' added.
                        Pkt.Payload &= Reader.Value
                    ElseIf Reader.Depth = 0 AndAlso Reader.NodeType = XmlNodeType.EndElement Then
                        RaiseEvent DataReceived(Me, Pkt)
                    End If
                End While
            End Using
        Catch ex As Exception
            ' A closed socket or a malformed packet ends the link.
        End Try
        ' Raised once whenever reading stops, whether the stream ended normally or an exception
        ' was caught.
        RaiseEvent SocketClosed(Me)
    End Sub
End Class

End Namespace
