' Stand-in for the maker's RenleTro.NAAP library (message sessions over TCP): the listener, session,
' channel, message and reply classes that 002 and 004 call, written from their callers. The wire form
' is this replacement's own; both ends use it. Each frame is a kind byte, the channel number, the
' message number and the payload (BinaryWriter's Int32 and String forms). The initiator numbers its
' channels 1, 3, 5 ..., the listening side 2, 4, 6 ...; a MSG is answered by a RPY with its number.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports RenleTro.Logger

Namespace RenleTro.NAAP

    ''' <summary>Accepts TCP connections as listening-side sessions.</summary>
    Public Class Listener
        Private ReadOnly mListener As TcpListener

        Public Sub New(Address As IPAddress, Port As Integer)
            mListener = New TcpListener(Address, Port)
        End Sub

        ''' <summary>A listener on Address:Port, already started.</summary>
        Public Shared Function GetListener(Address As IPAddress, Port As Integer) As Listener
            Dim Result As New Listener(Address, Port)
            Result.Start()
            Return Result
        End Function

        Public ReadOnly Property Server As Socket
            Get
                Return mListener.Server
            End Get
        End Property

        Public Sub Start()
            mListener.Start()
        End Sub

        Public Sub [Stop]()
            mListener.Stop()
        End Sub

        Public Function BeginAccept(Callback As AsyncCallback, State As Object) As IAsyncResult
            Return mListener.BeginAcceptTcpClient(Callback, State)
        End Function

        ''' <summary>The accepted session; it reads nothing until Start.</summary>
        Public Function EndAccept(Result As IAsyncResult) As Session
            Return New Session(mListener.EndAcceptTcpClient(Result), False)
        End Function
    End Class

    Public Class Session
        Friend Const FrameStart As Byte = 1, FrameClose As Byte = 2, FrameMsg As Byte = 3, FrameRpy As Byte = 4

        Public Delegate Sub ClosedDelegate(Session As Session)
        Public Delegate Sub ChannelStartedDelegate(Channel As Channel)
        Public Delegate Sub ChannelClosedDelegate(Channel As Channel)
        Public Event Closed As ClosedDelegate
        ''' <summary>Raised when the peer starts a channel.</summary>
        Public Event ChannelStarted As ChannelStartedDelegate
        ''' <summary>Raised when a channel is closed, by either side.</summary>
        Public Event ChannelClosed As ChannelClosedDelegate

        Private ReadOnly mClient As TcpClient
        Private ReadOnly mReader As BinaryReader
        Private ReadOnly mWriter As BinaryWriter
        Private ReadOnly mChannels As New Dictionary(Of Integer, Channel)
        Private mNextChannel As Integer
        Private mClosed As Boolean

        Public ReadOnly Property RemoteEndPoint As IPEndPoint

        Friend Sub New(Client As TcpClient, Initiator As Boolean)
            mClient = Client
            RemoteEndPoint = CType(Client.Client.RemoteEndPoint, IPEndPoint)
            mReader = New BinaryReader(Client.GetStream())
            mWriter = New BinaryWriter(Client.GetStream())
            mNextChannel = If(Initiator, 1, 2)
        End Sub

        ''' <summary>A session connected to Host:Port (not started); Nothing when it cannot connect.</summary>
        Public Shared Function CreateInitiator(Host As String, Port As Integer) As Session
            Try
                Return New Session(New TcpClient(Host, Port), True)
            Catch ex As SocketException
                AppLogger.LogMsg(LogLevel.Warning, "NAAP: cannot connect to {0}:{1}: {2}", Host, Port, ex.Message)
                Return Nothing
            End Try
        End Function

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return Not mClosed AndAlso mClient.Connected
            End Get
        End Property

        ''' <summary>Starts reading the peer's frames on a background thread.</summary>
        Public Sub Start()
            Dim Reader As New Thread(AddressOf Receive) With {.IsBackground = True, .Name = "NAAP " & RemoteEndPoint.ToString()}
            Reader.Start()
        End Sub

        ''' <summary>Starts the next channel of this side (the initiator's first is 1); Nothing if the session is down.</summary>
        Public Function StartChannel() As Channel
            Dim Started As Channel
            SyncLock mChannels
                Started = New Channel(Me, mNextChannel)
                mChannels(Started.Number) = Started
                mNextChannel += 2
            End SyncLock
            Return If(Send(FrameStart, Started.Number, 0, ""), Started, Nothing)
        End Function

        Friend Sub CloseChannel(Closing As Channel)
            SyncLock mChannels
                If Not mChannels.Remove(Closing.Number) Then Return
            End SyncLock
            Send(FrameClose, Closing.Number, 0, "")
            RaiseEvent ChannelClosed(Closing)
        End Sub

        Public Sub Close()
            SyncLock mChannels
                If mClosed Then Return
                mClosed = True
            End SyncLock
            mClient.Close()
            RaiseEvent Closed(Me)
        End Sub

        ''' <summary>Writes one frame; a failure closes the session and gives False.</summary>
        Friend Function Send(Kind As Byte, Number As Integer, MsgNo As Integer, Payload As String) As Boolean
            Try
                SyncLock mWriter
                    mWriter.Write(Kind)
                    mWriter.Write(Number)
                    mWriter.Write(MsgNo)
                    mWriter.Write(If(Payload, ""))
                    mWriter.Flush()
                End SyncLock
                Return True
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
                Close()
                Return False
            End Try
        End Function

        Private Sub Receive()
            Try
                Do
                    Dim Kind As Byte = mReader.ReadByte()
                    Dim Number As Integer = mReader.ReadInt32()
                    Dim MsgNo As Integer = mReader.ReadInt32()
                    Dim Payload As String = mReader.ReadString()
                    Dim Target As Channel = Nothing
                    SyncLock mChannels
                        If Kind = FrameStart Then mChannels(Number) = New Channel(Me, Number)
                        mChannels.TryGetValue(Number, Target)
                        If Kind = FrameClose Then mChannels.Remove(Number)
                    End SyncLock
                    If Target Is Nothing Then Continue Do
                    Try
                        Select Case Kind
                            Case FrameStart : RaiseEvent ChannelStarted(Target)
                            Case FrameClose : RaiseEvent ChannelClosed(Target)
                            Case FrameMsg : Target.OnMessage(New Message(Target, MsgNo, Payload))
                            Case FrameRpy : Target.OnReply(MsgNo, Payload)
                        End Select
                    Catch ex As Exception
                        AppLogger.LogMsg(LogLevel.Error, "NAAP: a handler failed: {0}", ex)
                    End Try
                Loop
            Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is ObjectDisposedException
                ' the peer closed the session, or the socket failed
            End Try
            Close()
        End Sub
    End Class

    Public Class Channel
        Public Delegate Sub MSGReceivedDelegate(Channel As Channel, Msg As Message)
        Public Event MSGReceived As MSGReceivedDelegate

        Friend ReadOnly Session As Session
        Private ReadOnly mReplies As New Dictionary(Of Integer, Reply)
        Private mNextMsgNo As Integer

        Public ReadOnly Property Number As Integer

        Friend Sub New(Session As Session, Number As Integer)
            Me.Session = Session
            Me.Number = Number
        End Sub

        ''' <summary>Sends Payload as a MSG; its RPY goes to Reply. False if the session is down.</summary>
        Public Function SendMSG(Payload As String, Reply As Reply) As Boolean
            Dim MsgNo As Integer
            SyncLock mReplies
                MsgNo = mNextMsgNo
                mNextMsgNo += 1
                If Reply IsNot Nothing Then mReplies(MsgNo) = Reply
            End SyncLock
            Return Session.Send(Session.FrameMsg, Number, MsgNo, Payload)
        End Function

        Public Sub Close()
            Session.CloseChannel(Me)
        End Sub

        Friend Sub OnMessage(Msg As Message)
            RaiseEvent MSGReceived(Me, Msg)
        End Sub

        Friend Sub OnReply(MsgNo As Integer, Payload As String)
            Dim Waiting As Reply = Nothing
            SyncLock mReplies
                If mReplies.TryGetValue(MsgNo, Waiting) Then mReplies.Remove(MsgNo)
            End SyncLock
            If Waiting IsNot Nothing Then Waiting.Arrive(Payload)
        End Sub
    End Class

    ''' <summary>A MSG received from the peer.</summary>
    Public Class Message
        Private ReadOnly mChannel As Channel
        Private ReadOnly mMsgNo As Integer

        Public ReadOnly Property Payload As String

        Friend Sub New(Channel As Channel, MsgNo As Integer, Payload As String)
            mChannel = Channel
            mMsgNo = MsgNo
            Me.Payload = Payload
        End Sub

        ''' <summary>Answers this MSG.</summary>
        Public Function SendRPY(Payload As String) As Boolean
            Return mChannel.Session.Send(Session.FrameRpy, mChannel.Number, mMsgNo, Payload)
        End Function
    End Class

    ''' <summary>Receives the RPY to one MSG.</summary>
    Public Class Reply
        Private ReadOnly mArrived As New ManualResetEvent(False)

        ''' <summary>The RPY's text; Nothing until it arrives.</summary>
        Public Property Payload As String

        Public Function WaitForReply(TimeoutMs As Integer, ExitContext As Boolean) As Boolean
            Return mArrived.WaitOne(TimeoutMs, ExitContext)
        End Function

        Friend Sub Arrive(Text As String)
            Payload = Text
            mArrived.Set()
        End Sub
    End Class

End Namespace
