Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports CleanStreamPrototypes
Imports log4net
Imports RTMP

Namespace Global.Icecast

    ''' <summary>
    ''' Encodes a unit's audio (MP3, or AAC in ADTS where the profile says so) and streams it to
    ''' every Icecast mount it holds. Init, EncodeBytes and InternallyTriggered work as in
    ''' StreamPackager; a TITLE set with SetMetadata goes to each server's metadata update.
    ''' </summary>
    Public Class IcecastPackager
        Inherits StreamPackager(Of IcecastSocket)

        ''' <summary>
        ''' New Icecast units start with the MP3 stereo profile at 128000 bit/s.
        ''' </summary>
        Public Sub New(name As String)
            MyBase.New(name, "Icecast", CodecProfile.MP3Stereo, 128000, True)
        End Sub

        ''' <summary>
        ''' Exposes the base class's Sockets array with the Icecast socket type.
        ''' </summary>
        Public ReadOnly Property IcecastSockets As IcecastSocket()
            Get
                Return Sockets
            End Get
        End Property
    End Class

    ''' <summary>
    ''' One Icecast source client: PUT to the mount (PublishPath) with basic authentication and the
    ''' stream's ice-* headers, then the encoded audio; a lost connection is made again after 5 s.
    ''' </summary>
    Public Class IcecastSocket
        Inherits StreamSocket

        Private Shared ReadOnly log As ILog = LogManager.GetLogger("CleanStreamAppender") ' the logger OnStart gives the log file

        Public Enum ClientState
            Stopped
            Connecting
            ''' <summary>The server accepted the source: audio flows.</summary>
            AckReceived
            ''' <summary>
            ''' Connected is another name for AckReceived, so comparing against either value tests
            ''' the same state.
            ''' </summary>
            Connected = AckReceived
            Disconnected
        End Enum

        ''' <summary>
        ''' Frames waiting for the worker thread. Send fills it on the caller's thread and Run
        ''' drains it, so it has to be a concurrent queue.
        ''' </summary>
        Private ReadOnly _queue As New ConcurrentQueue(Of EncodedFrame)
        ''' <summary>
        ''' Wakes Run when frames arrive or Stop is called. Without a signal, Run still wakes once a
        ''' second.
        ''' </summary>
        Private ReadOnly _signal As New AutoResetEvent(False)
        Private _thread As Thread
        Private _running As Boolean
        Private _client As TcpClient
        Private _info As EncoderInfo
        Private _title As String
        Private _state As ClientState = ClientState.Stopped

        Public Event StateChanged As EventHandler

        ''' <summary>PublishPath is the mount, e.g. /live.</summary>
        Public Sub New()
            ' These are Icecast's usual port and source user. ServerPort and Credentials also fall
            ' back to them when Port or Username is left empty.
            Port = 8000
            Username = "source"
        End Sub

        Public Property Url As String
        Public Property Genre As String
        Public Property Description As String

        Public ReadOnly Property State As ClientState
            Get
                Return _state
            End Get
        End Property

        Private ReadOnly Property ServerPort As Integer
            Get
                Return If(Port > 0, Port, 8000)
            End Get
        End Property

        Private ReadOnly Property Mount As String
            Get
                ' Normalises the mount: " live " becomes "/live", "/live" stays as it is, and
                ' Nothing becomes "/".
                Dim m = If(PublishPath, "").Trim()
                Return If(m.StartsWith("/"), m, "/" & m)
            End Get
        End Property

        Private Sub SetState(value As ClientState)
            ' Setting the same state again neither logs nor raises StateChanged.
            If _state = value Then Return
            _state = value
            log.Info("Icecast " & Name & " (" & Host & ":" & Port & Mount & "): " & value.ToString())
            RaiseEvent StateChanged(Me, EventArgs.Empty)
        End Sub

        Friend Overrides Sub Start(info As EncoderInfo, title As String)
            ' Stopping first means a second Start restarts the worker with the new encoder info,
            ' rather than leaving two threads draining one queue.
            [Stop]()
            _info = info
            _title = title
            _running = True
            _thread = New Thread(AddressOf Run) With {.IsBackground = True, .Name = "IcecastSocket " & Name}
            _thread.Start()
        End Sub

        Friend Overrides Sub [Stop]()
            Dim t = _thread
            If t Is Nothing Then Return
            ' The order matters. The flag ends both loops, the signal ends the wait, and closing
            ' the socket makes a blocked read or write fail at once. Only then does Stop join, for
            ' up to 3 s. The join is skipped when Stop runs on the worker itself.
            _running = False
            _signal.Set()
            CloseConnection()
            If t IsNot Thread.CurrentThread Then t.Join(3000)
            _thread = Nothing
            SetState(ClientState.Stopped)
        End Sub

        Friend Overrides Sub Send(frames As List(Of EncodedFrame))
            ' Frames are dropped until the server accepts the source, so nothing piles up during a
            ' connect or reconnect.
            If _state <> ClientState.AckReceived Then Return
            For Each f In frames
                _queue.Enqueue(f)
            Next
            Dim dropped As EncodedFrame = Nothing
            ' At most 1000 frames stay queued. When the server reads too slowly, the oldest frames
            ' are dequeued and lost first.
            While _queue.Count > 1000 AndAlso _queue.TryDequeue(dropped)
            End While
            _signal.Set()
        End Sub

        ''' <summary>Sends the title to the server's metadata update (admin/metadata, mode updinfo).</summary>
        Friend Overrides Sub SetTitle(title As String)
            ' The title is stored even while not accepted, so Run sends it once the server takes
            ' the source.
            _title = title
            If _state <> ClientState.AckReceived Then Return
            ' The request runs on the thread pool, so its HTTP request (up to 10 s) never blocks
            ' the caller or the streaming loop.
            ThreadPool.QueueUserWorkItem(Sub() SendTitle(title))
        End Sub

        Private Sub SendTitle(title As String)
            Try
                Dim address = "http://" & Host & ":" & ServerPort & "/admin/metadata?mount=" & Uri.EscapeDataString(Mount) &
                          "&mode=updinfo&charset=UTF-8&song=" & Uri.EscapeDataString(If(title, ""))
                Dim request = CType(WebRequest.Create(address), HttpWebRequest)
                request.Headers(HttpRequestHeader.Authorization) = "Basic " & Credentials()
                request.Timeout = 10000
                Using response = CType(request.GetResponse(), HttpWebResponse)
                    log.Debug("Icecast " & Name & " metadata: " & CInt(response.StatusCode))
                End Using
            Catch ex As Exception
                ' A failed update is only logged; streaming goes on.
                log.Warn("Icecast " & Name & " metadata update failed: " & ex.Message)
            End Try
        End Sub

        Private Function Credentials() As String
            ' Basic credentials are the base64 of "user:password". An empty Username becomes
            ' "source" and a Nothing password becomes an empty string.
            Return Convert.ToBase64String(Encoding.UTF8.GetBytes(If(String.IsNullOrEmpty(Username), "source", Username) & ":" & If(Password, "")))
        End Function

        Private Sub Run()
            While _running
                Try
                    ' Each pass is one connection attempt. Any exception ends it, the socket is
                    ' closed, and the loop tries again unless stopped.
                    SetState(ClientState.Connecting)
                    Dim stream = Connect()
                    SetState(ClientState.AckReceived)
                    ' Sends a title that was set before or during the connect.
                    If Not String.IsNullOrEmpty(_title) Then SetTitle(_title)
                    Dim frame As EncodedFrame = Nothing
                    While _running
                        ' Waking at least once a second lets the closed-connection check below run
                        ' even when no audio arrives.
                        _signal.WaitOne(1000)
                        While _running AndAlso _queue.TryDequeue(frame)
                            ' Frames are written back to back with no extra framing around them.
                            stream.Write(frame.Data, 0, frame.Data.Length)
                        End While
                        ' The server has nothing more to say while a source streams; readable with
                        ' nothing to read means it closed the connection.
                        If _client.Client.Poll(0, SelectMode.SelectRead) Then
                            If _client.Available = 0 Then Throw New IOException("connection closed by the server")
                            ' Reads and drops any pending bytes so the next poll does not report
                            ' the same data as readable again.
                            Dim discard = New Byte(_client.Available - 1) {}
                            stream.Read(discard, 0, discard.Length)
                        End If
                    End While
                Catch ex As Exception
                    ' Errors after Stop come from the socket being closed on purpose, so they are
                    ' not logged.
                    If _running Then log.Error("Icecast " & Name & ": " & ex.Message)
                End Try
                CloseConnection()
                If Not _running Then Exit While
                SetState(ClientState.Disconnected)
                ' Waits 5 s in 100 ms steps, so Stop ends the wait within a tenth of a second.
                For i = 1 To 50
                    If Not _running Then Exit For
                    Thread.Sleep(100)
                Next
            End While
        End Sub

        ''' <summary>Opens the connection and sends the source request; returns once the server accepts.</summary>
        Private Function Connect() As Stream
            _client = New TcpClient() With {.NoDelay = True}
            ' BeginConnect with a 10 s wait gives a connect timeout, which a plain
            ' TcpClient.Connect does not have.
            Dim ar = _client.BeginConnect(Host, ServerPort, Nothing, Nothing)
            If Not ar.AsyncWaitHandle.WaitOne(10000) Then Throw New IOException("connect timed out")
            _client.EndConnect(ar)
            _client.SendTimeout = 15000
            Dim stream = _client.GetStream()
            Dim request As New StringBuilder()
            request.Append("PUT " & Mount & " HTTP/1.1" & vbCrLf)
            request.Append("Host: " & Host & ":" & ServerPort & vbCrLf)
            request.Append("Authorization: Basic " & Credentials() & vbCrLf)
            ' MP3 frames go out as audio/mpeg and AAC frames as audio/aac.
            request.Append("Content-Type: " & If(_info.IsMp3, "audio/mpeg", "audio/aac") & vbCrLf)
            request.Append("ice-public: 0" & vbCrLf)
            ' Header removes line breaks, so a name or description cannot end the header block
            ' early. ice-name falls back to Name when StreamName is empty.
            request.Append("ice-name: " & Header(If(String.IsNullOrEmpty(StreamName), Name, StreamName)) & vbCrLf)
            If Not String.IsNullOrEmpty(Description) Then request.Append("ice-description: " & Header(Description) & vbCrLf)
            If Not String.IsNullOrEmpty(Genre) Then request.Append("ice-genre: " & Header(Genre) & vbCrLf)
            If Not String.IsNullOrEmpty(Url) Then request.Append("ice-url: " & Header(Url) & vbCrLf)
            ' The bitrate is sent in kbit/s: 128000 becomes bitrate=128.
            request.Append("ice-audio-info: bitrate=" & (_info.Bitrate \ 1000) & ";samplerate=" & _info.SampleRate & ";channels=" & _info.Channels & vbCrLf)
            request.Append(vbCrLf)
            Dim bytes = Encoding.UTF8.GetBytes(request.ToString())
            stream.Write(bytes, 0, bytes.Length)

            ' Reading the answer fails after 10 s instead of waiting for ever.
            _client.ReceiveTimeout = 10000
            Dim status = ReadLine(stream)
            ' Headers up to the blank line; an interim 100 Continue is followed by the real answer.
            While ReadLine(stream) <> ""
            End While
            If status.Contains(" 100 ") Then
                status = ReadLine(stream)
                While ReadLine(stream) <> ""
                End While
            End If
            ' "HTTP/1.0 200 OK" splits to "200" at index 1. Any other code, or a status line
            ' without a space, throws, and Run tries again.
            Dim parts = status.Split(" "c)
            Dim code = If(parts.Length > 1, parts(1), "")
            If code <> "200" Then Throw New IOException("server refused the source: " & status)
            Return stream
        End Function

        Private Shared Function Header(value As String) As String
            Return If(value, "").Replace(vbCr, " ").Replace(vbLf, " ")
        End Function

        Private Shared Function ReadLine(stream As Stream) As String
            Dim line As New List(Of Byte)
            While True
                ' Reads one byte at a time so nothing past the header block is consumed from the
                ' stream.
                Dim b = stream.ReadByte()
                If b < 0 Then Throw New IOException("connection closed by the server")
                If b = 10 Then Exit While
                ' CR is dropped and LF ends the line, so "HTTP/1.0 200 OK\r\n" returns "HTTP/1.0
                ' 200 OK". A bare CRLF returns "", which marks the end of the headers.
                If b <> 13 Then line.Add(CByte(b))
            End While
            Return Encoding.UTF8.GetString(line.ToArray())
        End Function

        Private Sub CloseConnection()
            ' The field is cleared before closing, so later code sees no client while the old one
            ' is shut.
            Dim c = _client
            _client = Nothing
            If c IsNot Nothing Then
                Try
                    c.Close()
                Catch
                End Try
            End If
            Dim dropped As EncodedFrame = Nothing
            ' Frames left over for the old connection are discarded, so a reconnect starts with
            ' fresh audio.
            While _queue.TryDequeue(dropped)
            End While
        End Sub
    End Class

End Namespace
