' Part of the SQL Server stand-in (stands in for SQL Server, which can't be had here): one client
' connection of System.Data.SqlClient (Mono's managed client) in TDS 7.4 over TCP. It answers PRELOGIN
' with encryption not supported (the client then sends everything in clear), checks LOGIN7's SQL login
' against the settings, takes MARS (SMP session headers) when the client asks for it, runs SQL batches,
' sp_executesql RPCs and transaction requests through SqlSession, and answers with the tokens SqlClient
' reads: ENVCHANGE, LOGINACK, COLMETADATA, ROW, RETURNSTATUS, RETURNVALUE, ERROR, DONE/DONEPROC/DONEINPROC.
' As SQL Server, it refuses an sp_executesql parameter sent as "default" (SqlClient's form of a Value of
' Nothing, not DBNull) with error 8178.

Friend Class TdsConnection

    Private Shared ReadOnly Ansi As Encoding = GetAnsi()

    Private ReadOnly Client As TcpClient
    Private ReadOnly Net As NetworkStream
    Private ReadOnly Settings As StandInSettings
    Private ReadOnly Spid As Integer
    Private PacketSize As Integer = 4096
    Private PacketId As Integer
    Private Mars As Boolean
    Private Session As SqlSession
    Private ReadOnly Channels As New Dictionary(Of Integer, Channel)   ' -1: plain TDS; else an SMP session id

    ''' <summary>Bytes and state of one TDS channel: the plain connection or one MARS session.</summary>
    Private Class Channel
        Public Message As New MemoryStream      ' the data of the packets of the message being received
        Public MessageType As Byte
        Public MessageStatus As Byte
        Public Received As UInteger             ' SMP packets received (SYN and DATA): the window follows it
        Public SendSeq As UInteger
    End Class

    Public Sub New(client As TcpClient, settings As StandInSettings, spid As Integer)
        Me.Client = client
        Me.Net = client.GetStream()
        Me.Settings = settings
        Me.Spid = spid
        Channels(-1) = New Channel
    End Sub

    Private Shared Function GetAnsi() As Encoding
        Try
            Return Encoding.GetEncoding(1252)
        Catch ex As Exception
            Return Encoding.GetEncoding(28591)
        End Try
    End Function

    Public Sub Run()
        Try
            Do
                Dim first = ReadExact(1)
                If first Is Nothing Then Exit Do
                If first(0) = &H53 AndAlso Mars Then
                    ' SMP header: SMID, flags, session id, length, sequence number, window
                    Dim h = ReadExact(15)
                    If h Is Nothing Then Exit Do
                    Dim flags = h(0)
                    Dim sid As Integer = BitConverter.ToUInt16(h, 1)
                    Dim data = ReadExact(CInt(BitConverter.ToUInt32(h, 3)) - 16)
                    If data Is Nothing Then Exit Do
                    Select Case flags
                        Case 1 ' SYN
                            Channels(sid) = New Channel With {.Received = 1}
                        Case 4 ' FIN
                            Channels.Remove(sid)
                        Case 8 ' DATA
                            If Not Channels.ContainsKey(sid) Then Exit Do
                            Channels(sid).Received += 1UI
                            Feed(sid, data)
                    End Select  ' ACK: the client's window; this server does not wait on it
                Else
                    Dim h = ReadExact(7)
                    If h Is Nothing Then Exit Do
                    Dim length = h(1) * 256 + h(2)
                    Dim body = ReadExact(length - 8)
                    If body Is Nothing Then Exit Do
                    Feed(-1, first.Concat(h).Concat(body).ToArray())
                End If
            Loop
        Catch ex As Exception When TypeOf ex Is IOException OrElse TypeOf ex Is SocketException OrElse TypeOf ex Is ObjectDisposedException
        Catch ex As Exception ' one broken connection must not end the server
            Console.Error.WriteLine("connection {0}: {1}", Spid, ex)
        Finally
            If Session IsNot Nothing Then Session.Dispose()
            Client.Close()
        End Try
    End Sub

    Private Function ReadExact(count As Integer) As Byte()
        Dim buf(count - 1) As Byte
        Dim got = 0
        While got < count
            Dim n = Net.Read(buf, got, count - got)
            If n <= 0 Then Return Nothing
            got += n
        End While
        Return buf
    End Function

    ' Gathers the packets of a channel's message; a whole message goes to Dispatch. (The client sends
    ' whole packets, in MARS one in each SMP DATA.)
    Private Sub Feed(sid As Integer, packet As Byte())
        Dim ch = Channels(sid)
        If ch.Message.Length = 0 Then
            ch.MessageType = packet(0)
            ch.MessageStatus = packet(1)
        End If
        ch.Message.Write(packet, 8, packet.Length - 8)
        If (packet(1) And 1) = 0 Then
            If sid >= 0 Then WriteSmp(sid, 2, New Byte() {}) ' ACK: opens the client's window for the next packet
            Return
        End If
        Dim message = ch.Message.ToArray()
        ch.Message.SetLength(0)
        Dispatch(sid, ch.MessageType, ch.MessageStatus, message)
    End Sub

    Private Sub Dispatch(sid As Integer, type As Byte, status As Byte, data As Byte())
        Select Case type
            Case 18 : Prelogin(sid, data)
            Case 16 : Login(sid, data)
            Case 6 ' attention: everything was already answered
                Dim w As New TokenWriter
                w.Done(&HFD, &H20, 0, 0)
                Send(sid, w)
            Case 1, 3, 14
                If Session Is Nothing Then Throw New IOException("request before login")
                If (status And &H8) <> 0 OrElse (status And &H10) <> 0 Then Session.Reset((status And &H10) <> 0)
                Dim r As New PayloadReader(data)
                r.Pos = If(data.Length >= 4, BitConverter.ToInt32(data, 0), 0)   ' ALL_HEADERS
                Dim w As New TokenWriter
                If type = 1 Then
                    Dim o = Session.Run(Encoding.Unicode.GetString(data, r.Pos, data.Length - r.Pos), New Dictionary(Of String, Object))
                    If Not WriteItems(w, o, False) Then w.Done(&HFD, 0, 0, 0)
                ElseIf type = 3 Then
                    Rpc(w, r)
                Else
                    TransactionRequest(w, r)
                End If
                Send(sid, w)
            Case Else
                Throw New IOException("unknown TDS message type " & type)
        End Select
    End Sub

    ' PRELOGIN: version 15.0, encryption not supported (so the client logs in and talks in clear),
    ' instance OK, MARS as the client asked.
    Private Sub Prelogin(sid As Integer, data As Byte())
        Dim clientMars = False
        Dim p = 0
        While p < data.Length AndAlso data(p) <> &HFF
            If data(p) = 4 Then clientMars = data(data(p + 1) * 256 + data(p + 2)) = 1
            p += 5
        End While
        Mars = clientMars
        Dim options = New Byte()() {New Byte() {15, 0, 7, &HD0, 0, 0}, New Byte() {2}, New Byte() {0}, New Byte() {}, New Byte() {CByte(If(clientMars, 1, 0))}}
        Dim w As New TokenWriter
        Dim offset = options.Length * 5 + 1
        For i = 0 To options.Length - 1
            w.B(CByte(i)) : w.B(CByte(offset >> 8)) : w.B(CByte(offset And &HFF)) : w.B(0) : w.B(CByte(options(i).Length))
            offset += options(i).Length
        Next
        w.B(&HFF)
        For Each o In options
            w.Bytes(o)
        Next
        Send(sid, w)
    End Sub

    Private Sub Login(sid As Integer, data As Byte())
        Dim field = Function(at As Integer) Encoding.Unicode.GetString(data, BitConverter.ToUInt16(data, at), 2 * BitConverter.ToUInt16(data, at + 2))
        Dim user = field(40)
        Dim scrambled = data.Skip(BitConverter.ToUInt16(data, 44)).Take(2 * BitConverter.ToUInt16(data, 46)).ToArray()
        For i = 0 To scrambled.Length - 1 ' the client swaps the halves of each byte and XORs it with A5
            Dim x = scrambled(i) Xor &HA5
            scrambled(i) = CByte(((x And &HF) << 4) Or (x >> 4))
        Next
        Dim password = Encoding.Unicode.GetString(scrambled)
        Dim database = field(68)
        If database = "" Then database = "master"
        Dim w As New TokenWriter
        Dim fail = Sub(number As Integer, severity As Byte, message As String)
                       w.ErrorToken(number, 1, severity, message)
                       w.Done(&HFD, 2, 0, 0)
                       Send(sid, w)
                       Client.Close()
                   End Sub
        If Not String.Equals(user, Settings.User, StringComparison.OrdinalIgnoreCase) OrElse password <> Settings.Password Then
            fail(18456, 14, "Login failed for user '" & user & "'.")
            Return
        End If
        Dim cannotOpen = "Cannot open database """ & database & """ requested by the login. "
        If database.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 OrElse database.StartsWith(".") Then
            fail(4060, 11, cannotOpen & "The login failed.")
            Return
        End If
        Try
            Directory.CreateDirectory(Settings.DataFolder)
            Session = New SqlSession(Path.Combine(Settings.DataFolder, database & ".sqlite"))
        Catch ex As Exception When TypeOf ex Is SqliteException OrElse TypeOf ex Is IOException OrElse TypeOf ex Is UnauthorizedAccessException
            fail(4060, 11, cannotOpen & ex.Message)
            Return
        End Try
        Dim requested = BitConverter.ToInt32(data, 8)
        Dim size = If(requested = 0, 4096, Math.Max(512, Math.Min(32767, requested)))
        w.EnvChange(1, TokenWriter.BVarChar(database), TokenWriter.BVarChar("master"))
        w.EnvChange(2, TokenWriter.BVarChar("us_english"), TokenWriter.BVarChar(""))
        w.EnvChange(7, New Byte() {5}.Concat(TokenWriter.Collation).ToArray(), New Byte() {0})
        w.EnvChange(4, TokenWriter.BVarChar(size.ToString(CultureInfo.InvariantCulture)), TokenWriter.BVarChar("4096"))
        Dim ack As New TokenWriter
        ack.B(1) : ack.Bytes({&H74, 0, 0, 4}) : ack.BVar("Microsoft SQL Server") : ack.Bytes({15, 0, 7, &HD0})
        w.WithLength(&HAD, ack)
        w.Done(&HFD, 0, 0, 0)
        Send(sid, w)
        PacketSize = size
    End Sub

    ' An RPC: sp_executesql (procedure id 10 or by name) with its statement, declarations and parameters.
    Private Sub Rpc(w As TokenWriter, r As PayloadReader)
        Dim nameLength = r.U16()
        Dim procId = If(nameLength = &HFFFF, r.U16(), 0)
        Dim procName = If(nameLength = &HFFFF, "", Encoding.Unicode.GetString(r.Bytes(nameLength * 2)))
        r.U16() ' option flags
        If procId <> 10 AndAlso Not procName.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
            w.ErrorToken(2812, 62, 16, "Could not find stored procedure '" & If(procName = "", "#" & procId, procName) & "'.")
            w.Done(&HFE, 2, 0, 0)
            Return
        End If
        Dim params As New List(Of RpcParam)
        While r.Pos < r.Data.Length AndAlso r.Data(r.Pos) <> &H80 AndAlso r.Data(r.Pos) <> &HFF
            params.Add(RpcParam.Read(r))
        End While
        Dim vars As New Dictionary(Of String, Object)
        For Each p In params.Skip(2)
            vars(p.Key) = p.Value
            If Not p.Supplied Then ' SqlClient sends a parameter whose Value is Nothing (not DBNull) as "default"
                w.ErrorToken(8178, 1, 16, "The parameterized query expects the parameter '" & p.Name & "', which was not supplied.")
                w.Done(&HFE, 2, 0, 0)
                Return
            End If
        Next
        Dim noCount = Session.NoCount ' SET options inside sp_executesql end with it
        Dim outcome = Session.Run(If(params.Count > 0, CStr(params(0).Value), ""), vars)
        Session.NoCount = noCount
        If WriteItems(w, outcome, True) Then Return
        w.B(&H79) : w.I32(outcome.ReturnStatus)
        For i = 2 To params.Count - 1 ' RETURNVALUE for each OUTPUT parameter, as the type it came in
            Dim p = params(i)
            If Not p.Output Then Continue For
            Dim col As New ColumnInfo With {.Kind = p.Kind, .Precision = p.Precision, .Scale = p.Scale, .Max = p.Kind = ColKind.Text OrElse p.Kind = ColKind.Binary}
            Dim v As Object = Nothing
            Try
                v = SqlSession.ConvertTo(p.Kind, vars(p.Key), p.Scale)
            Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
            End Try
            w.B(&HAC) : w.U16(i) : w.BVar(p.Name) : w.B(1) : w.I32(0) : w.U16(0)
            w.TypeInfo(col) : w.Value(col, v)
        Next
        w.Done(&HFE, 0, 0, 0)
    End Sub

    ' The tokens of what a batch produced: result sets, statement ends (DONE, in an RPC DONEINPROC) and
    ' transaction changes; then its error with the closing DONE. True when it ended in an error.
    Private Function WriteItems(w As TokenWriter, o As Outcome, rpc As Boolean) As Boolean
        For Each item In o.Items
            If TypeOf item Is ResultSet Then
                Dim rs = CType(item, ResultSet)
                w.ColMetadata(rs.Columns)
                For Each row In rs.Rows
                    w.B(&HD1)
                    For c = 0 To rs.Columns.Count - 1
                        w.Value(rs.Columns(c), row(c))
                    Next
                Next
            ElseIf TypeOf item Is StatementDone Then
                Dim d = CType(item, StatementDone)
                Dim counted = d.Count >= 0
                w.Done(CByte(If(rpc, &HFF, &HFD)), 1 Or If(counted, &H10, 0), d.CurCmd, If(counted, d.Count, 0))
            Else
                Dim t = CType(item, TranChange)
                Dim id = New Byte() {8}.Concat(BitConverter.GetBytes(t.Id)).ToArray()
                If t.Kind = 8 Then w.EnvChange(8, id, New Byte() {0}) Else w.EnvChange(t.Kind, New Byte() {0}, id)
            End If
        Next
        If o.Error Is Nothing Then Return False
        w.ErrorToken(o.Error.Number, 1, o.Error.Severity, o.Error.Message)
        w.Done(CByte(If(rpc, &HFE, &HFD)), 2, 0, 0)
        Return True
    End Function

    ' Transaction manager request: begin (5), commit (7), rollback (8); each may begin the next one.
    Private Sub TransactionRequest(w As TokenWriter, r As PayloadReader)
        Dim kind = r.U16()
        Dim o As New Outcome
        Try
            Select Case kind
                Case 5
                    r.B() ' isolation level: SQLite's is serializable
                    Session.BeginTran(o)
                Case 7, 8
                    If r.BVar() <> "" Then Throw New TSqlError(6401, 16, "Save points are not supported by this stand-in.")
                    Dim flags = r.B()
                    If kind = 7 Then Session.CommitTran(o) Else Session.RollbackTran(o)
                    If (flags And 1) <> 0 Then r.B() : r.BVar() : Session.BeginTran(o)
                Case Else
                    Throw New TSqlError(8509, 16, "Save points and distributed transactions are not supported by this stand-in.")
            End Select
        Catch ex As TSqlError
            o.Error = ex
        Catch ex As SqliteException
            o.Error = New TSqlError(50000, 16, ex.Message)
        End Try
        If Not WriteItems(w, o, False) Then w.Done(&HFD, 0, 0, 0)
    End Sub

    ' Sends a message as TDS packets of the negotiated size; in a MARS session each packet goes in an SMP DATA.
    Private Sub Send(sid As Integer, w As TokenWriter)
        Dim payload = w.ToArray()
        Dim pos = 0
        Do
            Dim n = Math.Min(PacketSize - 8, payload.Length - pos)
            Dim last = pos + n >= payload.Length
            Dim packet(n + 7) As Byte
            packet(0) = 4 : packet(1) = CByte(If(last, 1, 0))
            packet(2) = CByte((n + 8) >> 8) : packet(3) = CByte((n + 8) And &HFF)
            packet(4) = CByte(Spid >> 8) : packet(5) = CByte(Spid And &HFF)
            packet(6) = CByte(PacketId) : PacketId = (PacketId + 1) Mod 256
            Buffer.BlockCopy(payload, pos, packet, 8, n)
            If sid >= 0 Then WriteSmp(sid, 8, packet) Else Net.Write(packet, 0, packet.Length)
            pos += n
            If last Then Exit Do
        Loop
    End Sub

    Private Sub WriteSmp(sid As Integer, flags As Byte, data As Byte())
        Dim ch = Channels(sid)
        Dim m As New MemoryStream
        Dim bw As New BinaryWriter(m)
        bw.Write(CByte(&H53)) : bw.Write(flags) : bw.Write(CUShort(sid)) : bw.Write(CUInt(16 + data.Length))
        bw.Write(ch.SendSeq) : bw.Write(ch.Received + 4UI) : bw.Write(data)
        If flags = 8 Then ch.SendSeq += 1UI
        Net.Write(m.ToArray(), 0, CInt(m.Length))
    End Sub

    ''' <summary>Reads the values of a request.</summary>
    Friend Class PayloadReader
        Public ReadOnly Data As Byte()
        Public Pos As Integer

        Public Sub New(data As Byte())
            Me.Data = data
        End Sub

        Public Function Bytes(n As Integer) As Byte()
            Dim b(n - 1) As Byte
            Buffer.BlockCopy(Data, Pos, b, 0, n)
            Pos += n
            Return b
        End Function

        Public Function B() As Byte
            Pos += 1
            Return Data(Pos - 1)
        End Function

        Public Function U16() As Integer
            Pos += 2
            Return BitConverter.ToUInt16(Data, Pos - 2)
        End Function

        Public Function I32() As Integer
            Pos += 4
            Return BitConverter.ToInt32(Data, Pos - 4)
        End Function

        Public Function BVar() As String
            Return Encoding.Unicode.GetString(Bytes(B() * 2))
        End Function

        ' A PLP value (varchar(max) and the like): total length, then chunks up to a zero length.
        Public Function Plp() As Byte()
            Dim total = BitConverter.ToInt64(Bytes(8), 0)
            If total = -1 Then Return Nothing
            Dim m As New MemoryStream
            Do
                Dim chunk = I32()
                If chunk = 0 Then Return m.ToArray()
                m.Write(Bytes(chunk), 0, chunk)
            Loop
        End Function
    End Class

    ''' <summary>
    ''' One RPC parameter: its name, whether it is OUTPUT, whether it has a value (not "default"), its value and the kind it goes back as. SqlClient
    ''' sends the nullable types: INTN, BITN, FLTN, DATETIMN, DECIMALN, DATE, DATETIME2, (N)(VAR)CHAR,
    ''' VARBINARY and, for a statement over 4000 characters, NTEXT.
    ''' </summary>
    Private Class RpcParam
        Public Name As String
        Public Key As String  ' the variable's name as SqlSession keeps it: lower case, without @
        Public Output As Boolean
        Public Supplied As Boolean
        Public Value As Object
        Public Kind As ColKind
        Public Precision As Byte = 38
        Public Scale As Byte

        Public Shared Function Read(r As PayloadReader) As RpcParam
            Dim p As New RpcParam With {.Name = r.BVar()}
            p.Key = p.Name.TrimStart("@"c).ToLowerInvariant()
            Dim status = r.B()
            p.Output = (status And 1) <> 0
            p.Supplied = (status And 2) = 0
            Dim type = r.B()
            Dim raw As Byte()
            Select Case type
                Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                    Dim size = r.B()
                    raw = r.Bytes(r.B())
                    p.Kind = If(type = &H68, ColKind.Bit, If(type = &H6D, ColKind.Float, If(type = &H6F, ColKind.DateTime, If(size = 8, ColKind.BigInt, ColKind.Int))))
                    If raw.Length = 0 Then Return p
                    Select Case type
                        Case &H26 : p.Value = If(raw.Length = 1, CLng(raw(0)), If(raw.Length = 2, BitConverter.ToInt16(raw, 0), If(raw.Length = 4, BitConverter.ToInt32(raw, 0), BitConverter.ToInt64(raw, 0))))
                        Case &H68 : p.Value = raw(0) <> 0
                        Case &H6D : p.Value = If(raw.Length = 4, CDbl(BitConverter.ToSingle(raw, 0)), BitConverter.ToDouble(raw, 0))
                        Case Else
                            If raw.Length = 4 Then ' smalldatetime: days and minutes
                                p.Value = New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(raw, 0)).AddMinutes(BitConverter.ToUInt16(raw, 2))
                            Else ' datetime: days and 1/300 seconds
                                p.Value = New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(raw, 0)).AddTicks(CLng(Math.Round(BitConverter.ToUInt32(raw, 4) * 10000000.0 / 300)))
                            End If
                    End Select
                Case &H6A, &H6C ' DECIMALN, NUMERICN: sign, then the value times 10^scale
                    r.B() : p.Precision = r.B() : p.Scale = r.B()
                    raw = r.Bytes(r.B())
                    p.Kind = ColKind.DecimalNum
                    If raw.Length = 0 Then Return p
                    Dim mag(11) As Byte
                    Buffer.BlockCopy(raw, 1, mag, 0, Math.Min(12, raw.Length - 1))
                    p.Value = New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), raw(0) = 0, p.Scale)
                Case &H28, &H2A ' DATE: days since 0001-01-01; DATETIME2: time in 10^-scale s, then the date
                    Dim scale = If(type = &H2A, r.B(), CByte(0))
                    raw = r.Bytes(r.B())
                    p.Kind = ColKind.DateTime
                    If raw.Length = 0 Then Return p
                    Dim timeLength = If(type = &H28, 0, If(scale <= 2, 3, If(scale <= 4, 4, 5)))
                    Dim units As Long = 0
                    For i = timeLength - 1 To 0 Step -1
                        units = units * 256 + raw(i)
                    Next
                    Dim days = raw(timeLength) + raw(timeLength + 1) * 256 + raw(timeLength + 2) * 65536
                    p.Value = New Date(1, 1, 1).AddDays(days).AddTicks(units * CLng(Math.Pow(10, 7 - scale)))
                Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD ' n/var/char, var/binary; a max size comes as PLP
                    Dim maxLength = r.U16()
                    Dim isText = type <> &HA5 AndAlso type <> &HAD
                    If isText Then r.Bytes(5) ' collation
                    If maxLength = &HFFFF Then
                        raw = r.Plp()
                    Else
                        Dim length = r.U16()
                        raw = If(length = &HFFFF, Nothing, r.Bytes(length))
                    End If
                    p.Kind = If(isText, ColKind.Text, ColKind.Binary)
                    If raw IsNot Nothing Then p.Value = If(Not isText, raw, If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(raw), CObj(Ansi.GetString(raw))))
                Case &H63, &H23 ' NTEXT, TEXT
                    r.I32() : r.Bytes(5)
                    Dim length = r.I32()
                    p.Kind = ColKind.Text
                    If length >= 0 Then p.Value = If(type = &H63, Encoding.Unicode, Ansi).GetString(r.Bytes(length))
                Case Else
                    Throw New IOException("parameter type " & type & " is not supported by this stand-in")
            End Select
            Return p
        End Function
    End Class

End Class

''' <summary>Builds the tokens of an answer (little-endian, as TDS has them).</summary>
Friend Class TokenWriter
    Private ReadOnly M As New MemoryStream
    Private ReadOnly W As New BinaryWriter(M)
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' SQL_Latin1_General_CP1_CI_AS

    Public Sub B(v As Byte)
        W.Write(v)
    End Sub

    Public Sub U16(v As Integer)
        W.Write(CUShort(v And &HFFFF))
    End Sub

    Public Sub I32(v As Integer)
        W.Write(v)
    End Sub

    Public Sub Bytes(v As Byte())
        W.Write(v)
    End Sub

    Public Sub BVar(s As String)
        W.Write(BVarChar(s))
    End Sub

    Public Shared Function BVarChar(s As String) As Byte()
        Return New Byte() {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
    End Function

    Public Function ToArray() As Byte()
        W.Flush()
        Return M.ToArray()
    End Function

    Public Sub WithLength(token As Byte, body As TokenWriter)
        Dim bytes = body.ToArray()
        B(token) : U16(bytes.Length) : W.Write(bytes)
    End Sub

    Public Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        Dim body As New TokenWriter
        body.B(type) : body.Bytes(newValue) : body.Bytes(oldValue)
        WithLength(&HE3, body)
    End Sub

    Public Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        B(token) : U16(status) : U16(curCmd) : W.Write(count)
    End Sub

    Public Sub ErrorToken(number As Integer, state As Byte, severity As Byte, message As String)
        Dim body As New TokenWriter
        body.I32(number) : body.B(state) : body.B(severity)
        body.U16(message.Length) : body.Bytes(Encoding.Unicode.GetBytes(message))
        body.BVar("CabineTRACK SQL Server stand-in") : body.BVar("") : body.I32(1)
        WithLength(&HAA, body)
    End Sub

    Public Sub ColMetadata(cols As List(Of ColumnInfo))
        B(&H81) : U16(cols.Count)
        For Each c In cols
            I32(0) : U16(1) ' user type; flags: nullable
            TypeInfo(c)
            BVar(c.Name)
        Next
    End Sub

    Public Sub TypeInfo(c As ColumnInfo)
        Select Case c.Kind
            Case ColKind.Int : B(&H26) : B(4)
            Case ColKind.BigInt : B(&H26) : B(8)
            Case ColKind.Bit : B(&H68) : B(1)
            Case ColKind.Float : B(&H6D) : B(8)
            Case ColKind.DateTime : B(&H6F) : B(8)
            Case ColKind.DecimalNum : B(&H6A) : B(17) : B(c.Precision) : B(c.Scale)
            Case ColKind.Text : B(&HE7) : U16(If(c.Max, &HFFFF, 8000)) : Bytes(Collation)
            Case ColKind.Binary : B(&HA5) : U16(If(c.Max, &HFFFF, 8000))
        End Select
    End Sub

    Public Sub Value(c As ColumnInfo, v As Object)
        If v Is Nothing Then
            If c.Kind <> ColKind.Text AndAlso c.Kind <> ColKind.Binary Then
                B(0)
            ElseIf c.Max Then
                W.Write(-1L)
            Else
                U16(&HFFFF)
            End If
            Return
        End If
        Select Case c.Kind
            Case ColKind.Int : B(4) : I32(CInt(v))
            Case ColKind.BigInt : B(8) : W.Write(CLng(v))
            Case ColKind.Bit : B(1) : B(CByte(If(CBool(v), 1, 0)))
            Case ColKind.Float : B(8) : W.Write(CDbl(v))
            Case ColKind.DateTime
                Dim d = CDate(v)
                Dim days = (d.Date - New Date(1900, 1, 1)).Days
                Dim ticks = CLng(Math.Round(d.TimeOfDay.Ticks * 300.0 / 10000000))
                If ticks >= 300L * 86400 Then days += 1 : ticks = 0
                B(8) : I32(days) : I32(CInt(ticks))
            Case ColKind.DecimalNum
                Dim d = CDec(v)
                Dim bits = Decimal.GetBits(Decimal.Truncate(Math.Abs(d) * CDec(Math.Pow(10, c.Scale))))
                B(17) : B(CByte(If(d < 0, 0, 1))) : I32(bits(0)) : I32(bits(1)) : I32(bits(2)) : I32(0)
            Case Else
                Dim bytes = If(c.Kind = ColKind.Text, Encoding.Unicode.GetBytes(CStr(v)), CType(v, Byte()))
                If c.Max Then
                    W.Write(CLng(bytes.Length))
                    If bytes.Length > 0 Then I32(bytes.Length) : W.Write(bytes)
                    I32(0)
                Else
                    U16(bytes.Length) : W.Write(bytes)
                End If
        End Select
    End Sub
End Class
