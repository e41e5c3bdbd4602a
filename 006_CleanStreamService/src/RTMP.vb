Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports CleanStreamPrototypes
Imports log4net
Imports NAudio.Wave

Namespace Global.RTMP

    ''' <summary>
    ''' Encodes a unit's audio (AAC, or MP3 where the profile says so) and publishes it to every
    ''' RTMP output it holds. Init takes the source (float or 16-bit PCM); each EncodeBytes(n) reads
    ''' n bytes of 16-bit PCM from it, or, when InternallyTriggered, a timer reads 100 ms at a time.
    ''' </summary>
    Public Class RTMPPackager
        Inherits StreamPackager(Of RTMPSocket)

        Public Sub New(name As String)
            ' New RTMP units start with the AAC+ stereo profile at 32000 bit/s.
            MyBase.New(name, "RTMP", CodecProfile.AACPlusStereo, 32000, False)
        End Sub

        ''' <summary>
        ''' Exposes the base class's Sockets array with the RTMP socket type.
        ''' </summary>
        Public ReadOnly Property RTMPSockets As RTMPSocket()
            Get
                Return Sockets
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One RTMP output: publishes to rtmp://Host:Port/PublishPath/StreamName. It connects on Start
    ''' (handshake, connect, createStream, publish), sends onMetaData and the AAC sequence header,
    ''' then the audio as FLV audio messages; a lost connection is made again after 5 s.
    ''' </summary>
    Public Class RTMPSocket
        Inherits StreamSocket

        Private Shared ReadOnly log As ILog = LogManager.GetLogger("CleanStreamAppender") ' the logger OnStart gives the log file

        Public Enum ClientState
            Stopped
            Connecting
            ''' <summary>Connected to the application; the stream is not published yet.</summary>
            Connected
            ''' <summary>The server accepted the publish: audio flows.</summary>
            AckReceived
            ''' <summary>
            ''' Playing is another name for AckReceived.
            ''' </summary>
            Playing = AckReceived
            Disconnected
        End Enum

        ''' <summary>
        ''' Payload bytes per outgoing chunk. Connect announces this size to the server, and
        ''' WriteMessage splits payloads at it.
        ''' </summary>
        Private Const OutChunkSize As Integer = 4096
        Private ReadOnly _queue As New ConcurrentQueue(Of EncodedFrame)
        Private ReadOnly _signal As New AutoResetEvent(False)
        ''' <summary>
        ''' Makes whole-message writes exclusive between the streaming thread and the reader thread,
        ''' which also writes ping answers and acknowledgements.
        ''' </summary>
        Private ReadOnly _writeLock As New Object
        Private _thread As Thread
        Private _running As Boolean
        Private _client As TcpClient
        Private _stream As Stream
        Private _info As EncoderInfo
        Private _title As String
        ''' <summary>
        ''' Set by SetTitle on any thread; StreamAudio checks it on each wake and resends
        ''' onMetaData.
        ''' </summary>
        Private _titleChanged As Boolean
        Private _state As ClientState = ClientState.Stopped

        Public Event StateChanged As EventHandler

        Public Sub New()
            Port = 1935
        End Sub

        Public ReadOnly Property State As ClientState
            Get
                Return _state
            End Get
        End Property

        Private Sub SetState(value As ClientState)
            If _state = value Then Return
            _state = value
            log.Info("RTMP " & Name & " (" & Host & ":" & Port & "/" & PublishPath & "/" & StreamName & "): " & value.ToString())
            RaiseEvent StateChanged(Me, EventArgs.Empty)
        End Sub

        ''' <summary>The title came already through SetTitle.</summary>
        Friend Overrides Sub Start(info As EncoderInfo, title As String)
            ' The title parameter is not used here; _title already holds what SetTitle stored.
            [Stop]()
            _info = info
            _running = True
            _thread = New Thread(AddressOf Run) With {.IsBackground = True, .Name = "RTMPSocket " & Name}
            _thread.Start()
        End Sub

        Friend Overrides Sub [Stop]()
            Dim t = _thread
            If t Is Nothing Then Return
            ' The flag ends both loops, the signal wakes StreamAudio, and closing the socket fails
            ' any blocked read or write before the join of up to 3 s.
            _running = False
            _signal.Set()
            ' True lets CloseConnection send FCUnpublish and deleteStream while the stream is
            ' still published.
            CloseConnection(True)
            If t IsNot Thread.CurrentThread Then t.Join(3000)
            _thread = Nothing
            SetState(ClientState.Stopped)
        End Sub

        Friend Overrides Sub Send(frames As List(Of EncodedFrame))
            ' Frames are dropped until the publish is accepted.
            If _state <> ClientState.AckReceived Then Return
            For Each f In frames
                _queue.Enqueue(f)
            Next
            ' About 20 s of frames at most wait for a slow server.
            Dim dropped As EncodedFrame = Nothing
            While _queue.Count > 1000 AndAlso _queue.TryDequeue(dropped)
            End While
            _signal.Set()
        End Sub

        Friend Overrides Sub SetTitle(title As String)
            _title = title
            ' StreamAudio picks this up after the signal. If the title is set before the connect,
            ' it still goes into the first onMetaData.
            _titleChanged = True
            _signal.Set()
        End Sub

        Private Sub Run()
            While _running
                Try
                    ' Connect either returns with the stream published or throws. StreamAudio
                    ' returns or throws only when its loop ends, and then the socket is closed and
                    ' Run retries.
                    SetState(ClientState.Connecting)
                    Connect()
                    SetState(ClientState.AckReceived)
                    StreamAudio()
                Catch ex As Exception
                    If _running Then log.Error("RTMP " & Name & ": " & ex.Message)
                End Try
                CloseConnection(False)
                If Not _running Then Exit While
                SetState(ClientState.Disconnected)
                For i = 1 To 50
                    If Not _running Then Exit For
                    Thread.Sleep(100)
                Next
            End While
        End Sub

        ' ---- connection ----

        Private _inChunkSize As Integer = 128
        ''' <summary>
        ''' The message stream id from createStream. 0 means there is none, which also holds back
        ''' acknowledgements in ReadExact.
        ''' </summary>
        Private _streamId As Integer
        Private _transaction As Integer
        ''' <summary>
        ''' State kept per chunk stream id, because chunk headers of formats 1 to 3 leave out fields
        ''' and reuse the values of the previous chunk on the same id.
        ''' </summary>
        Private ReadOnly _inChunks As New Dictionary(Of Integer, InChunkStream)
        ''' <summary>
        ''' Total bytes read on this connection; ReadExact compares it with _lastAck and the window
        ''' size.
        ''' </summary>
        Private _received As Long
        ''' <summary>
        ''' The server's window size, replaced by a Window Acknowledgement Size message in
        ''' HandleControl.
        ''' </summary>
        Private _windowAckSize As Long = 2500000
        Private _lastAck As Long

        ''' <summary>
        ''' Data collects a message's payload across chunks and is Nothing between messages.
        ''' </summary>
        Private Class InChunkStream
            Public Timestamp As Integer
            Public Length As Integer
            Public TypeId As Integer
            Public StreamId As Integer
            Public Data As MemoryStream
        End Class

        Private Class RtmpMessage
            Public TypeId As Integer
            Public StreamId As Integer
            Public Payload As Byte()
        End Class

        Private Sub Connect()
            ' Resets the per-connection protocol state, because each reconnect starts a fresh
            ' session with 128-byte chunks.
            _inChunks.Clear()
            _inChunkSize = 128
            _received = 0
            _lastAck = 0
            _transaction = 0
            _client = New TcpClient() With {.NoDelay = True}
            Dim ar = _client.BeginConnect(Host, If(Port > 0, Port, 1935), Nothing, Nothing)
            If Not ar.AsyncWaitHandle.WaitOne(10000) Then Throw New IOException("connect timed out")
            _client.EndConnect(ar)
            _client.ReceiveTimeout = 15000
            _client.SendTimeout = 15000
            _stream = _client.GetStream()

            ' Handshake: C0 C1, S0 S1 S2, C2 (= S1).
            Dim c1 = New Byte(1535) {}
            Dim rnd As New Random()
            rnd.NextBytes(c1)
            ' The first 8 bytes of C1 are its time and zero fields; clearing them leaves the
            ' random filler only in the rest.
            Array.Clear(c1, 0, 8)
            ' C0, the version byte 3, and the 1536-byte C1 go out together in one 1537-byte write.
            Dim c0c1 = New Byte(1536) {}
            c0c1(0) = 3
            Array.Copy(c1, 0, c0c1, 1, 1536)
            _stream.Write(c0c1, 0, c0c1.Length)
            Dim s0 = ReadExact(1)
            If s0(0) <> 3 Then Throw New IOException("server answered RTMP version " & s0(0))
            Dim s1 = ReadExact(1536)
            ' S2 is read and ignored.
            ReadExact(1536)
            ' C2 echoes S1 back to the server.
            _stream.Write(s1, 0, s1.Length)

            ' A Set Chunk Size message (type 1) on control chunk stream 2 announces 4096-byte
            ' chunks. It must precede any longer message, since WriteMessage splits at that size.
            WriteMessage(2, 1, 0, 0, BigEndian(OutChunkSize))

            Dim app = If(PublishPath, "").Trim("/"c)
            Dim tcUrl = "rtmp://" & Host & ":" & If(Port > 0, Port, 1935) & "/" & app
            Dim connectId = SendCommand("connect", New Dictionary(Of String, Object) From {
                {"app", app}, {"type", "nonprivate"}, {"flashVer", "FMLE/3.0 (compatible; FMSc/1.0)"}, {"tcUrl", tcUrl}})
            ' Throws unless the server answers this transaction with _result within 15 s.
            WaitForResult(connectId)
            SetState(ClientState.Connected)

            Dim createId = SendCommand("createStream", Nothing)
            Dim result = WaitForResult(createId)
            ' The createStream _result holds the command name, the transaction, a null and the
            ' stream id. The number at index 3 is used, or 1 when it is missing or not a number.
            _streamId = CInt(If(result.Count > 3 AndAlso TypeOf result(3) Is Double, result(3), 1.0))

            Dim publishName = If(StreamName, "")
            If Not String.IsNullOrEmpty(Username) Then
                ' Credentials go as a query on the publish name: stream "show" with user "u" and
                ' password "p" becomes "show?user=u&pass=p". A name that already has a query gets
                ' "&" instead of "?".
                publishName &= If(publishName.Contains("?"), "&", "?") & "user=" & Uri.EscapeDataString(Username) & "&pass=" & Uri.EscapeDataString(If(Password, ""))
            End If
            ' Publish goes on chunk stream 8 for the new stream, with transaction 0, a null
            ' command object, the name and the publishing type "live".
            WriteMessage(8, 20, _streamId, 0, Amf0.Encode("publish", 0.0, Nothing, publishName, "live"))
            ' Wait for onStatus NetStream.Publish.Start.
            Dim deadline = DateTime.UtcNow.AddSeconds(15)
            ' Each ReadMessage can block for up to the 15 s receive timeout, so the deadline is
            ' checked only between messages.
            While DateTime.UtcNow < deadline
                Dim m = ReadMessage()
                If m.TypeId = 20 Then
                    Dim values = Amf0.Decode(m.Payload)
                    If values.Count > 0 AndAlso "onStatus".Equals(values(0)) Then
                        Dim code = GetCode(values)
                        If code = "NetStream.Publish.Start" Then Return
                        ' Codes of the form NetStream.Publish.BadName or NetStream.Publish.Failed
                        ' end the attempt. Other status codes are skipped while waiting.
                        If code.Contains("Failed") OrElse code.Contains("BadName") OrElse code.Contains("Rejected") OrElse code.Contains("Error") Then
                            Throw New IOException("publish refused: " & code)
                        End If
                    End If
                End If
            End While
            Throw New IOException("no answer to publish")
        End Sub

        Private Shared Function GetCode(values As List(Of Object)) As String
            For Each v In values
                ' The first dictionary among the values that has a "code" key wins. "" comes back
                ' when there is none, so callers can use string methods without null checks.
                Dim o = TryCast(v, Dictionary(Of String, Object))
                If o IsNot Nothing AndAlso o.ContainsKey("code") Then Return CStr(o("code"))
            Next
            Return ""
        End Function

        Private Function SendCommand(name As String, commandObject As Dictionary(Of String, Object)) As Integer
            ' Transaction numbers count up from 1 on each connection, and WaitForResult matches
            ' replies by them.
            _transaction += 1
            ' Commands go on chunk stream 3 as type 20 (AMF0 command) on message stream 0.
            WriteMessage(3, 20, 0, 0, Amf0.Encode(name, CDbl(_transaction), commandObject))
            Return _transaction
        End Function

        Private Function WaitForResult(transaction As Integer) As List(Of Object)
            Dim deadline = DateTime.UtcNow.AddSeconds(15)
            While DateTime.UtcNow < deadline
                Dim m = ReadMessage()
                If m.TypeId <> 20 Then Continue While
                Dim values = Amf0.Decode(m.Payload)
                ' Skips data, audio and replies to other transactions. A matching reply that is
                ' not _result, such as _error, throws with its code.
                If values.Count < 2 OrElse Not TypeOf values(1) Is Double OrElse CInt(values(1)) <> transaction Then Continue While
                If "_result".Equals(values(0)) Then Return values
                Throw New IOException(CStr(values(0)) & " " & GetCode(values))
            End While
            Throw New IOException("no answer from the server")
        End Function

        ''' <summary>Sends the stream header, then frames as they come, answering the server in between.</summary>
        Private Sub StreamAudio()
            ' From here on the reader thread does all reading: it answers pings and notices a
            ' refused or ended publish, while this thread only writes.
            Dim reader As New Thread(AddressOf ReadLoop) With {.IsBackground = True, .Name = "RTMPSocket reader " & Name}
            reader.Start()
            Dim firstTimestamp As Long = -1
            SendMetadata()
            ' For AAC, the sequence header (AACPacketType 0, time 0) has to reach the server
            ' before any raw frame. MP3 has no sequence header.
            If _info.AudioSpecificConfig IsNot Nothing Then
                WriteAudio(0, _info.FlvHeaderByte, 0, _info.AudioSpecificConfig)
            End If
            Dim frame As EncodedFrame = Nothing
            While _running AndAlso _client IsNot Nothing AndAlso _client.Connected
                _signal.WaitOne(1000)
                If _titleChanged Then
                    _titleChanged = False
                    SendMetadata()
                End If
                While _running AndAlso _queue.TryDequeue(frame)
                    ' Timestamps count from the first frame sent: frames at 5000 and 5023 ms go
                    ' out as 0 and 23.
                    If firstTimestamp < 0 Then firstTimestamp = frame.TimestampMs
                    WriteAudio(CInt(frame.TimestampMs - firstTimestamp), _info.FlvHeaderByte, 1, frame.Data)
                End While
                ' When ReadLoop has ended, the server closed or refused the stream; the exception
                ' hands control back to Run for a reconnect.
                If Not reader.IsAlive Then Throw New IOException("connection closed by the server")
            End While
        End Sub

        Private Sub SendMetadata()
            ' audiodatarate is in kbit/s, so 32000 becomes 32. stereo is true only for two
            ' channels.
            Dim meta As New Dictionary(Of String, Object) From {
                {"audiocodecid", CDbl(_info.FlvCodecId)}, {"audiodatarate", _info.Bitrate / 1000.0},
                {"audiosamplerate", CDbl(_info.SampleRate)}, {"audiosamplesize", 16.0},
                {"stereo", _info.Channels = 2}}
            If Not String.IsNullOrEmpty(_title) Then meta("title") = _title
            ' Sends @setDataFrame with onMetaData as a type 18 data message on chunk stream 5, at
            ' the start and again whenever the title changes.
            WriteMessage(5, 18, _streamId, 0, Amf0.Encode("@setDataFrame", "onMetaData", New Amf0.EcmaArray(meta)))
        End Sub

        Private Sub WriteAudio(timestamp As Integer, header As Byte, aacPacketType As Byte, data As Byte())
            ' FLV codec id 10 is AAC, whose body needs a second byte, the AACPacketType. An MP3
            ' body carries only the header byte before the data.
            Dim isAac = _info.FlvCodecId = 10
            Dim body = New Byte(data.Length + If(isAac, 2, 1) - 1) {}
            body(0) = header
            If isAac Then body(1) = aacPacketType
            Array.Copy(data, 0, body, If(isAac, 2, 1), data.Length)
            ' Audio messages go on chunk stream 4 as type 8.
            WriteMessage(4, 8, _streamId, timestamp, body)
        End Sub

        Private Sub ReadLoop()
            Try
                While _running AndAlso _stream IsNot Nothing
                    Dim m = ReadMessage()
                    If m.TypeId = 20 Then
                        Dim values = Amf0.Decode(m.Payload)
                        Dim code = GetCode(values)
                        ' Only NetStream.Publish codes other than Start end the loop. Other
                        ' messages are read and dropped, so acknowledgements and ping answers keep
                        ' flowing.
                        If code.StartsWith("NetStream.Publish.") AndAlso code <> "NetStream.Publish.Start" Then
                            log.Warn("RTMP " & Name & ": " & code)
                            Exit While
                        End If
                    End If
                End While
            Catch ex As Exception
                If _running Then log.Debug("RTMP " & Name & " reader: " & ex.Message)
            End Try
            ' Wakes StreamAudio so it sees the dead reader at once rather than after up to a
            ' second.
            _signal.Set()
        End Sub

        ''' <summary>Reads chunks until one message is whole; protocol control messages are handled here.</summary>
        Private Function ReadMessage() As RtmpMessage
            While True
                Dim b = ReadExact(1)(0)
                ' In the basic header, the top 2 bits are the chunk format and the low 6 bits the
                ' chunk stream id. Ids 0 and 1 mean the id follows in 1 or 2 more bytes.
                Dim fmt = b >> 6
                Dim csid As Integer = b And &H3F
                If csid = 0 Then
                    csid = 64 + ReadExact(1)(0)
                ElseIf csid = 1 Then
                    Dim x = ReadExact(2)
                    ' The two-byte form is little-endian: bytes 0x10 0x01 give 64 + 16 + 256 =
                    ' 336.
                    csid = 64 + x(0) + x(1) * 256
                End If
                Dim cs As InChunkStream = Nothing
                If Not _inChunks.TryGetValue(csid, cs) Then
                    cs = New InChunkStream()
                    _inChunks(csid) = cs
                End If
                Dim ts As Integer = 0
                If fmt <= 2 Then
                    ' Header size by format: 0 takes 11 bytes (time, length, type, stream id), 1
                    ' takes 7 (delta, length, type) and 2 takes 3 (delta only). Format 3 takes
                    ' none and reuses the stored values.
                    Dim h = ReadExact(If(fmt = 0, 11, If(fmt = 1, 7, 3)))
                    ts = (CInt(h(0)) << 16) Or (CInt(h(1)) << 8) Or h(2)
                    If fmt <= 1 Then
                        cs.Length = (CInt(h(3)) << 16) Or (CInt(h(4)) << 8) Or h(5)
                        cs.TypeId = h(6)
                    End If
                    ' The message stream id is the only little-endian field of the chunk header.
                    If fmt = 0 Then cs.StreamId = h(7) Or (CInt(h(8)) << 8) Or (CInt(h(9)) << 16) Or (CInt(h(10)) << 24)
                    ' A time of 0xFFFFFF means a 4-byte extended timestamp follows. It is read to
                    ' keep the stream aligned but not used.
                    If ts = &HFFFFFF Then ReadExact(4)
                    ' Format 0 carries an absolute time; formats 1 and 2 carry a delta that is
                    ' added to the last time.
                    If fmt = 0 Then cs.Timestamp = ts Else cs.Timestamp += ts
                End If
                If cs.Data Is Nothing Then cs.Data = New MemoryStream()
                ' Each chunk carries at most the incoming chunk size of the remaining payload: a
                ' 300-byte message with 128-byte chunks arrives as 128, 128 and 44 bytes.
                Dim toRead = Math.Min(_inChunkSize, cs.Length - CInt(cs.Data.Length))
                If toRead > 0 Then
                    Dim part = ReadExact(toRead)
                    cs.Data.Write(part, 0, part.Length)
                End If
                If cs.Data.Length >= cs.Length Then
                    Dim m As New RtmpMessage With {.TypeId = cs.TypeId, .StreamId = cs.StreamId, .Payload = cs.Data.ToArray()}
                    cs.Data = Nothing
                    ' Protocol control messages are consumed here and reading goes on, so callers
                    ' only receive other messages.
                    If Not HandleControl(m) Then Return m
                End If
            End While
            Return Nothing
        End Function

        Private Function HandleControl(m As RtmpMessage) As Boolean
            Select Case m.TypeId
                Case 1 ' Set Chunk Size
                    ' Set Chunk Size: the top bit is reserved, so it is masked off.
                    _inChunkSize = ReadInt32(m.Payload, 0) And &H7FFFFFFF
                Case 5 ' Window Acknowledgement Size
                    _windowAckSize = ReadInt32(m.Payload, 0)
                Case 4 ' User Control: answer a ping request
                    ' User control event 6 is a ping request. The answer is event 7 with the same
                    ' 4-byte timestamp, sent on chunk stream 2.
                    If m.Payload.Length >= 6 AndAlso m.Payload(0) = 0 AndAlso m.Payload(1) = 6 Then
                        Dim answer = New Byte(5) {}
                        answer(1) = 7
                        Array.Copy(m.Payload, 2, answer, 2, 4)
                        WriteMessage(2, 4, 0, 0, answer)
                    End If
                ' These are accepted and ignored; returning True keeps them away from callers.
                Case 3, 6 ' Acknowledgement, Set Peer Bandwidth
                Case Else
                    Return False
            End Select
            Return True
        End Function

        Private Function ReadExact(count As Integer) As Byte()
            Dim data = New Byte(count - 1) {}
            Dim got = 0
            While got < count
                ' Loops until exactly count bytes have arrived, because a stream read can return
                ' fewer. A read of 0 means the server closed the connection.
                Dim n = _stream.Read(data, got, count - got)
                If n <= 0 Then Throw New IOException("connection closed by the server")
                got += n
            End While
            _received += count
            ' With the default window of 2,500,000 bytes, an acknowledgement carrying the running
            ' total goes out after 2,500,000 bytes, again after 5,000,000, and so on. None is sent
            ' before createStream has given a stream id.
            If _received - _lastAck >= _windowAckSize AndAlso _streamId > 0 Then
                _lastAck = _received
                WriteMessage(2, 3, 0, 0, BigEndian(CInt(_received And &H7FFFFFFF)))
            End If
            Return data
        End Function

        ''' <summary>Writes one message as a type-0 chunk and type-3 continuation chunks.</summary>
        Private Sub WriteMessage(csid As Integer, typeId As Integer, streamId As Integer, timestamp As Integer, payload As Byte())
            Using ms As New MemoryStream()
                ' Timestamps of 0xFFFFFF and above are written as 0xFFFFFF, with the real value in
                ' a 4-byte extended field after each chunk header.
                Dim extended = timestamp >= &HFFFFFF
                Dim ts = If(extended, &HFFFFFF, timestamp)
                ' The one-byte basic header uses format 0, so csid must lie between 2 and 63.
                ms.WriteByte(CByte(csid And &H3F))
                ms.WriteByte(CByte((ts >> 16) And &HFF)) : ms.WriteByte(CByte((ts >> 8) And &HFF)) : ms.WriteByte(CByte(ts And &HFF))
                Dim len = payload.Length
                ms.WriteByte(CByte((len >> 16) And &HFF)) : ms.WriteByte(CByte((len >> 8) And &HFF)) : ms.WriteByte(CByte(len And &HFF))
                ms.WriteByte(CByte(typeId))
                ms.Write(BitConverter.GetBytes(streamId), 0, 4)
                If extended Then ms.Write(BigEndian(timestamp), 0, 4)
                Dim pos = 0
                While pos < len
                    If pos > 0 Then
                        ' Continuation chunks use format 3 (0xC0): a 10000-byte payload goes out
                        ' as 4096, 4096 and 1808 bytes with a 1-byte header before each
                        ' continuation.
                        ms.WriteByte(CByte(&HC0 Or (csid And &H3F)))
                        If extended Then ms.Write(BigEndian(timestamp), 0, 4)
                    End If
                    Dim n = Math.Min(OutChunkSize, len - pos)
                    ms.Write(payload, pos, n)
                    pos += n
                End While
                ' The whole message is built first and written in one call under the lock, so
                ' chunks from the two writing threads never interleave.
                Dim bytes = ms.ToArray()
                SyncLock _writeLock
                    Dim s = _stream
                    If s Is Nothing Then Throw New IOException("not connected")
                    s.Write(bytes, 0, bytes.Length)
                End SyncLock
            End Using
        End Sub

        Private Sub CloseConnection(leave As Boolean)
            Dim c = _client
            If c Is Nothing Then Return
            ' Unpublishing is tried only on Stop, and only while the publish is accepted. Failures
            ' are ignored because the socket is closed straight after.
            If leave AndAlso _streamId > 0 AndAlso _state = ClientState.AckReceived Then
                Try
                    WriteMessage(8, 20, _streamId, 0, Amf0.Encode("FCUnpublish", 0.0, Nothing, If(StreamName, "")))
                    WriteMessage(3, 20, 0, 0, Amf0.Encode("deleteStream", 0.0, Nothing, CDbl(_streamId)))
                Catch
                End Try
            End If
            ' The fields are cleared before closing, so WriteMessage on the other thread fails
            ' with "not connected" and ReadLoop's loop condition ends.
            _client = Nothing
            _stream = Nothing
            _streamId = 0
            Try
                c.Close()
            Catch
            End Try
            Dim dropped As EncodedFrame = Nothing
            ' Frames queued for the old connection are dropped.
            While _queue.TryDequeue(dropped)
            End While
        End Sub

        Private Shared Function BigEndian(value As Integer) As Byte()
            ' Returns four bytes, most significant first: 4096 gives 00 00 10 00.
            Return {CByte((value >> 24) And &HFF), CByte((value >> 16) And &HFF), CByte((value >> 8) And &HFF), CByte(value And &HFF)}
        End Function

        Private Shared Function ReadInt32(data As Byte(), offset As Integer) As Integer
            ' The big-endian reverse of BigEndian; the payload must hold 4 bytes from offset.
            Return (CInt(data(offset)) << 24) Or (CInt(data(offset + 1)) << 16) Or (CInt(data(offset + 2)) << 8) Or data(offset + 3)
        End Function
    End Class

    ''' <summary>AMF0 encoding and decoding of the values RTMP commands carry.</summary>
    Friend Module Amf0
        ''' <summary>
        ''' Encoded as an AMF0 ECMA array (marker 8) with a count. A plain dictionary goes out as an
        ''' object (marker 3) instead.
        ''' </summary>
        Friend Class EcmaArray
            Public ReadOnly Items As Dictionary(Of String, Object)
            Public Sub New(items As Dictionary(Of String, Object))
                Me.Items = items
            End Sub
        End Class

        ''' <summary>
        ''' Writes the values in order, each with its type marker. For example, Encode("publish",
        ''' 0.0, Nothing, "x", "live") gives a string, a number, a null and two strings.
        ''' </summary>
        Public Function Encode(ParamArray values() As Object) As Byte()
            Using ms As New MemoryStream()
                For Each v In values
                    WriteValue(ms, v)
                Next
                Return ms.ToArray()
            End Using
        End Function

        Private Sub WriteValue(ms As MemoryStream, v As Object)
            If v Is Nothing Then
                ms.WriteByte(5)
            ElseIf TypeOf v Is Double OrElse TypeOf v Is Integer Then
                ms.WriteByte(0)
                ' AMF0 has only 8-byte big-endian numbers, so integers are widened to Double: 1
                ' becomes 00 3F F0 00 00 00 00 00 00.
                Dim b = BitConverter.GetBytes(CDbl(v))
                Array.Reverse(b)
                ms.Write(b, 0, 8)
            ElseIf TypeOf v Is Boolean Then
                ms.WriteByte(1)
                ms.WriteByte(If(CBool(v), CByte(1), CByte(0)))
            ElseIf TypeOf v Is String Then
                ms.WriteByte(2)
                WriteString(ms, CStr(v))
            ElseIf TypeOf v Is EcmaArray Then
                Dim items = DirectCast(v, EcmaArray).Items
                ms.WriteByte(8)
                Dim n = items.Count
                ms.WriteByte(CByte((n >> 24) And &HFF)) : ms.WriteByte(CByte((n >> 16) And &HFF)) : ms.WriteByte(CByte((n >> 8) And &HFF)) : ms.WriteByte(CByte(n And &HFF))
                WriteProperties(ms, items)
            ElseIf TypeOf v Is Dictionary(Of String, Object) Then
                ms.WriteByte(3)
                WriteProperties(ms, DirectCast(v, Dictionary(Of String, Object)))
            Else
                ' Any other type throws an ArgumentException instead of writing a partial value.
                Throw New ArgumentException("AMF0 cannot carry " & v.GetType().Name)
            End If
        End Sub

        Private Sub WriteProperties(ms As MemoryStream, items As Dictionary(Of String, Object))
            For Each kvp In items
                WriteString(ms, kvp.Key)
                WriteValue(ms, kvp.Value)
            Next
            ' Objects and ECMA arrays end with an empty key (00 00) followed by the object-end
            ' marker 9.
            ms.WriteByte(0) : ms.WriteByte(0) : ms.WriteByte(9)
        End Sub

        Private Sub WriteString(ms As MemoryStream, s As String)
            Dim b = Encoding.UTF8.GetBytes(s)
            ' A string is a 2-byte big-endian length followed by the UTF-8 bytes: "app" becomes 00
            ' 03 61 70 70.
            ms.WriteByte(CByte((b.Length >> 8) And &HFF)) : ms.WriteByte(CByte(b.Length And &HFF))
            ms.Write(b, 0, b.Length)
        End Sub

        ''' <summary>Decodes the values of a command message; objects become dictionaries.</summary>
        Public Function Decode(data As Byte()) As List(Of Object)
            Dim result As New List(Of Object)
            Dim pos = 0
            ' A truncated payload throws IndexOutOfRangeException, which ends decoding and keeps
            ' the values read so far.
            Try
                While pos < data.Length
                    result.Add(ReadValue(data, pos))
                End While
            Catch ex As IndexOutOfRangeException
            End Try
            Return result
        End Function

        Private Function ReadValue(data As Byte(), ByRef pos As Integer) As Object
            ' pos is ByRef, so each reader moves it past what it consumed and the caller continues
            ' from there.
            Dim marker = data(pos)
            pos += 1
            Select Case marker
                Case 0
                    Dim b = New Byte(7) {}
                    Array.Copy(data, pos, b, 0, 8)
                    Array.Reverse(b)
                    pos += 8
                    Return BitConverter.ToDouble(b, 0)
                Case 1
                    pos += 1
                    Return data(pos - 1) <> 0
                Case 2
                    Return ReadString(data, pos)
                Case 3
                    Return ReadProperties(data, pos)
                Case 8
                    ' The count of an ECMA array is skipped; its properties end at the same 00 00
                    ' 09 terminator as an object's.
                    pos += 4
                    Return ReadProperties(data, pos)
                Case 5, 6
                    ' Null (5) and undefined (6) both come back as Nothing.
                    Return Nothing
                Case 10
                    ' A strict array is a 4-byte big-endian count followed by that many values.
                    Dim n = (CInt(data(pos)) << 24) Or (CInt(data(pos + 1)) << 16) Or (CInt(data(pos + 2)) << 8) Or data(pos + 3)
                    pos += 4
                    Dim list As New List(Of Object)
                    For i = 1 To n
                        list.Add(ReadValue(data, pos))
                    Next
                    Return list
                Case Else
                    ' Types not used by the commands read here end the decoding.
                    pos = data.Length
                    Return Nothing
            End Select
        End Function

        Private Function ReadProperties(data As Byte(), ByRef pos As Integer) As Dictionary(Of String, Object)
            Dim o As New Dictionary(Of String, Object)
            While True
                Dim key = ReadString(data, pos)
                ' The terminator is an empty key followed by byte 9. An empty key followed by any
                ' other byte is read as a real property.
                If key = "" AndAlso data(pos) = 9 Then
                    pos += 1
                    Exit While
                End If
                o(key) = ReadValue(data, pos)
            End While
            Return o
        End Function

        Private Function ReadString(data As Byte(), ByRef pos As Integer) As String
            Dim n = (CInt(data(pos)) << 8) Or data(pos + 1)
            pos += 2
            Dim s = Encoding.UTF8.GetString(data, pos, n)
            pos += n
            Return s
        End Function
    End Module

    ''' <summary>One encoded frame and its time in the stream.</summary>
    Friend Class EncodedFrame
        Public Data As Byte()
        ''' <summary>
        ''' Milliseconds from the start of encoding, counted from the samples encoded before this
        ''' frame.
        ''' </summary>
        Public TimestampMs As Long
    End Class

    ''' <summary>What an output needs to describe the encoded stream.</summary>
    Friend Class EncoderInfo
        Public IsMp3 As Boolean
        Public SampleRate As Integer
        Public Channels As Integer
        Public Bitrate As Integer
        ''' <summary>AAC AudioSpecificConfig (RTMP sequence header); Nothing for MP3.</summary>
        Public AudioSpecificConfig As Byte()
        Public ReadOnly Property FlvCodecId As Integer
            Get
                ' The FLV audio codec id is 2 for MP3 and 10 for AAC.
                Return If(IsMp3, 2, 10)
            End Get
        End Property
        ''' <summary>FLV audio tag header: codec, 44 kHz flag (always set for AAC), 16 bit, stereo or mono.</summary>
        Public ReadOnly Property FlvHeaderByte As Byte
            Get
                ' Examples: AAC stereo gives 0xAF, MP3 stereo gives 0x2F and AAC mono gives 0xAE.
                Return CByte((FlvCodecId << 4) Or (3 << 2) Or 2 Or If(Channels = 2, 1, 0))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' Drives one codec wrapper (FDKAAC.AacEncoder, or LameDLLWrap.Mp3Encoder for the MP3
    ''' profiles) the way the HLS encoder does: Encode(n) moves n bytes of 16-bit PCM from the source
    ''' into the encoder's input and returns the frames that come out.
    ''' </summary>
    Friend Class AudioEncoderPump
        Implements IDisposable

        Private ReadOnly _source As IWaveProvider
        ''' <summary>
        ''' The buffer the codec pulls from; Encode moves source bytes into it.
        ''' </summary>
        Private ReadOnly _input As BufferedWaveProvider
        Private ReadOnly _encoder As FDKAAC.IAudioEncoder
        Private ReadOnly _samplesPerFrame As Integer
        Private _samples As Long
        Public ReadOnly Info As EncoderInfo

        ''' <summary>
        ''' The position in this table is the AAC sampling frequency index: 48000 is index 3 and
        ''' 44100 is index 4.
        ''' </summary>
        Private Shared ReadOnly AacSampleRates As Integer() = {96000, 88200, 64000, 48000, 44100, 32000, 24000, 22050, 16000, 12000, 11025, 8000, 7350}

        Public Shared Function IsMp3Profile(profile As CodecProfile) As Boolean
            Return profile = CodecProfile.MP3 OrElse profile = CodecProfile.MP3Stereo
        End Function

        Public Shared Function To16Bit(source As IWaveProvider) As IWaveProvider
            If source.WaveFormat.Encoding = WaveFormatEncoding.IeeeFloat Then
                ' Float input is converted to 16-bit PCM; any other encoding is passed through
                ' unchanged.
                Return source.ToSampleProvider().ToWaveProvider16()
            End If
            Return source
        End Function

        ''' <summary>adts: AAC frames behind ADTS headers (Icecast) instead of bare (RTMP).</summary>
        Public Sub New(profile As CodecProfile, bitrate As Integer, source As IWaveProvider, adts As Boolean)
            _source = source
            Dim fmt = source.WaveFormat
            ' Holds up to 10 s of audio. On overflow, new samples are dropped instead of raising
            ' an error. With ReadFully False, a read returns only what is buffered.
            _input = New BufferedWaveProvider(fmt) With {.BufferDuration = TimeSpan.FromSeconds(10), .DiscardOnBufferOverflow = True, .ReadFully = False}
            Info = New EncoderInfo With {.IsMp3 = IsMp3Profile(profile), .SampleRate = fmt.SampleRate, .Channels = fmt.Channels, .Bitrate = bitrate}
            If Info.IsMp3 Then
                _encoder = New LameDLLWrap.Mp3Encoder(bitrate, False)
            Else
                _encoder = New FDKAAC.AacEncoder(CodecProfileLookup.ProfileToFDKMode(profile), bitrate, False) With {
                    .TransportMux = If(adts, FDKAAC.TransportMux.ADTS, FDKAAC.TransportMux.Raw)}
                ' AudioSpecificConfig: object type 2 (AAC-LC, what the codec writes), rate index, channels.
                Dim rateIndex = Array.IndexOf(AacSampleRates, fmt.SampleRate)
                Dim asc = (2 << 11) Or (rateIndex << 7) Or (fmt.Channels << 3)
                ' Example: 44100 Hz stereo gives rate index 4, and (2<<11)|(4<<7)|(2<<3) = 0x1210,
                ' which becomes the bytes 12 10.
                Info.AudioSpecificConfig = {CByte(asc >> 8), CByte(asc And &HFF)}
            End If
            _encoder.Init(_input)
            ' FrameSize in bytes divided by the bytes per sample frame gives the samples per
            ' encoded frame; for 16-bit stereo, 4096 bytes would be 1024 samples.
            _samplesPerFrame = _encoder.FrameSize \ fmt.BlockAlign
        End Sub

        Public Function Encode(byteCount As Integer) As List(Of EncodedFrame)
            Dim frames As New List(Of EncodedFrame)
            If byteCount > 0 Then
                Dim align = _source.WaveFormat.BlockAlign
                ' Trims the request to whole sample frames, so no partial sample reaches the
                ' encoder: 1001 bytes at BlockAlign 4 become 1000.
                byteCount -= byteCount Mod align
                Dim buffer = New Byte(byteCount - 1) {}
                Dim got = _source.Read(buffer, 0, byteCount)
                ' The source may return fewer bytes than asked for; only what arrived is buffered.
                If got > 0 Then _input.AddSamples(buffer, 0, got)
            End If
            ' Drains the encoder, stopping once a call produced nothing and either took no input
            ' or left the buffer empty.
            Do
                Dim produced = 0, consumed = 0
                Dim output = _encoder.EncodeFrame(produced, consumed, False)
                If produced > 0 Then
                    If Info.IsMp3 Then
                        ' LAME hands out bytes as they come; cut them into whole MP3 frames.
                        _mp3Pending.Write(output, 0, produced)
                        TakeMp3Frames(frames)
                    Else
                        Dim data = New Byte(produced - 1) {}
                        Array.Copy(output, data, produced)
                        ' Time comes from the sample count: 2048 samples at 44100 Hz give
                        ' 2048*1000\44100 = 46 ms.
                        frames.Add(New EncodedFrame With {.Data = data, .TimestampMs = _samples * 1000 \ Info.SampleRate})
                        _samples += _samplesPerFrame
                    End If
                End If
                If produced = 0 AndAlso (consumed = 0 OrElse _input.BufferedBytes = 0) Then Exit Do
            Loop
            Return frames
        End Function

        Private ReadOnly _mp3Pending As New MemoryStream()
        Private Shared ReadOnly Mp3Bitrates1 As Integer() = {0, 32, 40, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320}
        Private Shared ReadOnly Mp3Bitrates2 As Integer() = {0, 8, 16, 24, 32, 40, 48, 56, 64, 80, 96, 112, 128, 144, 160}
        Private Shared ReadOnly Mp3Rates1 As Integer() = {44100, 48000, 32000}

        ''' <summary>Moves every whole MPEG audio layer III frame of _mp3Pending into frames.</summary>
        Private Sub TakeMp3Frames(frames As List(Of EncodedFrame))
            Dim data = _mp3Pending.ToArray()
            Dim pos = 0
            While pos + 4 <= data.Length
                ' Bytes before a frame header are skipped one at a time until the 11-bit sync
                ' pattern is found.
                If data(pos) <> &HFF OrElse (data(pos + 1) And &HE0) <> &HE0 Then
                    pos += 1
                    Continue While
                End If
                ' version: 3 = MPEG-1, 2 = MPEG-2, 0 = MPEG-2.5; layer 1 = layer III.
                Dim version = (data(pos + 1) >> 3) And 3
                Dim layer = (data(pos + 1) >> 1) And 3
                Dim bitrateIndex = data(pos + 2) >> 4
                Dim rateIndex = (data(pos + 2) >> 2) And 3
                ' Rejects the reserved version 1, layers other than III, free or invalid bitrates
                ' and the reserved rate, then resumes the search one byte further on.
                If version = 1 OrElse layer <> 1 OrElse bitrateIndex = 0 OrElse bitrateIndex = 15 OrElse rateIndex = 3 Then
                    pos += 1
                    Continue While
                End If
                ' MPEG-2 halves and MPEG-2.5 quarters the MPEG-1 sample rates: index 0 gives
                ' 44100, 22050 or 11025.
                Dim rate = Mp3Rates1(rateIndex) >> If(version = 3, 0, If(version = 2, 1, 2))
                Dim kbps = If(version = 3, Mp3Bitrates1, Mp3Bitrates2)(bitrateIndex)
                ' Example: MPEG-1 at 128 kbit/s and 44100 Hz without padding gives
                ' 144000*128\44100 = 417 bytes; a set padding bit adds 1.
                Dim length = If(version = 3, 144000, 72000) * kbps \ rate + ((data(pos + 2) >> 1) And 1)
                ' An incomplete frame at the end waits for the next call.
                If pos + length > data.Length Then Exit While
                Dim frame = New Byte(length - 1) {}
                Array.Copy(data, pos, frame, 0, length)
                frames.Add(New EncodedFrame With {.Data = frame, .TimestampMs = _samples * 1000 \ Info.SampleRate})
                ' MPEG-1 layer III frames hold 1152 samples and MPEG-2 or 2.5 frames hold 576,
                ' which moves the next frame's timestamp forward.
                _samples += If(version = 3, 1152, 576)
                pos += length
            End While
            ' Keeps only the unread tail, so the next call starts at the partial frame.
            _mp3Pending.SetLength(0)
            _mp3Pending.Write(data, pos, data.Length - pos)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            _encoder.Dispose()
        End Sub
    End Class

End Namespace
