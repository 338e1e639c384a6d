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

    Public Sub New(ByVal Session As RenleTro.NAAP.Session)
        If Session Is Nothing Then Throw New ArgumentNullException("Session")

        mSession = Session
        AddHandler mSession.Closed, AddressOf mSession_Closed
        AddHandler mSession.ChannelStarted, AddressOf mSession_ChannelStarted
        AddHandler mSession.ChannelClosed, AddressOf mSession_ChannelClosed
    End Sub

    Public Overrides ReadOnly Property IsConnected As Boolean
        Get
            Return mSession IsNot Nothing AndAlso mSession.IsConnected
        End Get
    End Property

    Public Overrides ReadOnly Property RemoteEndPoint As System.Net.IPEndPoint
        Get
            Return If(mSession Is Nothing, Nothing, mSession.RemoteEndPoint)
        End Get
    End Property

    Public Overrides Sub Start()
        If mSession Is Nothing Then Throw New ArgumentNullException("Session")
        mSession.Start()
    End Sub

    Public Overrides Sub Shutdown()
        If mSession IsNot Nothing Then
            mSession.Close()
            mSession = Nothing
        End If
        mChannel = Nothing
    End Sub

    ''' <summary>Sends a ping; True when the station answered.</summary>
    Public Overrides Function StatusPing() As Boolean
        If Not IsConnected Then Return False
        Dim RPYPayload As String = Nothing
        Return SendMSG("<ping/>", RPYPayload)
    End Function

    Protected Sub mSession_Closed(ByVal Session As RenleTro.NAAP.Session)
    End Sub

    Protected Sub mSession_ChannelStarted(ByVal Channel As RenleTro.NAAP.Channel)
        If Channel.Number = 1 Then
            mChannel = Channel
            AddHandler Channel.MSGReceived, AddressOf mChannel_MSGReceived
        End If
    End Sub

    Protected Sub mSession_ChannelClosed(ByVal Channel As RenleTro.NAAP.Channel)
        If Channel.Number = 1 Then
            OnConnectionClosed()
            RemoveHandler Channel.MSGReceived, AddressOf mChannel_MSGReceived
            mChannel = Nothing
        End If
    End Sub

    Protected Sub mChannel_MSGReceived(ByVal Channel As RenleTro.NAAP.Channel, ByVal Msg As RenleTro.NAAP.Message)
        Msg.SendRPY("<dt>" & Now.ToString("MM/dd/yyyy hh:mm:ss.fff tt") & "</dt>")
        OnDataReceived(Msg.Payload)
    End Sub

    ''' <summary>
    ''' False when the message could not be sent; a reply that did not come in 30 s is logged and
    ''' leaves RPYPayload Nothing.
    ''' </summary>
    Protected Function SendMSG(ByVal MSGPayload As String, ByRef RPYPayload As String) As Boolean
        RPYPayload = Nothing
        If mChannel Is Nothing OrElse mSession Is Nothing Then Return False

        Dim Reply As New RenleTro.NAAP.Reply()
        If Not mChannel.SendMSG(MSGPayload, Reply) Then Return False
        If Reply.WaitForReply(30000, False) Then
            RPYPayload = Reply.Payload
            If RPYPayload Is Nothing Then RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Warning, "Waiting for reply - Timeout")
        Else
            RenleTro.Logger.AppLogger.LogMsg(RenleTro.Logger.LogLevel.Warning, "SendMSG failed - Timeout waiting for reply")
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
        mXmlComm.Shutdown()
    End Sub

    Protected Sub mXmlComm_SocketClosed(ByVal XmlConn As XmlConnection)
        OnConnectionClosed()
    End Sub

    Protected Sub mXmlComm_DataReceived(ByVal XmlConn As XmlConnection, ByVal RxPkt As XmlConnection.RxPacket)
        mXmlComm.SendAck(RxPkt.SeqNum)
        If RxPkt.Type = "MSG" Then OnDataReceived(RxPkt.Payload)
    End Sub
End Class

End Namespace
