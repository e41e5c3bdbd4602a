Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports log4net
Imports NAudio.Wave

Namespace Global.RTPAudio

    ''' <summary>
    ''' Receives RTP carrying linear PCM (L16 or L24, network byte order, as AES67 and Livewire send
    ''' it) on a multicast group or a unicast port and raises DataAvailable with the samples in the
    ''' working format given to the constructor (IEEE float or 16-bit PCM; the channels are mapped,
    ''' the sample rate is taken to be the sender's).
    ''' The payload types 10 and 11 are L16 stereo and mono. For a dynamic payload type the sample
    ''' size and channel count come from the first two packets in sequence: the timestamp step gives
    ''' the frames in the earlier packet, its payload length over it the bytes of a frame.
    ''' </summary>
    Public Class RTPAudioReceiver
        Implements IWaveIn

        Private Shared ReadOnly log As ILog = LogManager.GetLogger(GetType(RTPAudioReceiver))

        Private ReadOnly _format As WaveFormat
        Private ReadOnly _bindAddress As IPAddress
        Private ReadOnly _group As IPAddress
        Private ReadOnly _port As Integer
        Private ReadOnly _packetBuffer() As Byte
        Private _socket As Socket
        Private _thread As Thread
        Private _running As Boolean
        Private ReadOnly _lock As New Object

        ' Stream state: the sample size in bytes (2 = L16, 3 = L24) and the channel count, 0 until known.
        Private _bytesPerSample As Integer
        Private _channels As Integer
        Private _lastSequence As Integer = -1
        Private _lastTimestamp As UInteger
        Private _lastPayloadLen As Integer
        Private _lastSsrc As UInteger

        Public Event DataAvailable As EventHandler(Of WaveInEventArgs) Implements IWaveIn.DataAvailable
        Public Event RecordingStopped As EventHandler(Of StoppedEventArgs) Implements IWaveIn.RecordingStopped

        ''' <summary>
        ''' group is the multicast group to join; an address outside 224.0.0.0-239.255.255.255 (or an
        ''' empty one) makes the receiver listen for unicast on bindAddress:port. bufferSize is the
        ''' largest datagram taken (at least 1500 bytes).
        ''' </summary>
        Public Sub New(format As WaveFormat, bindAddress As String, group As String, port As Integer, bufferSize As Integer)
            If format Is Nothing Then Throw New ArgumentNullException(NameOf(format))
            If Not (format.Encoding = WaveFormatEncoding.IeeeFloat AndAlso format.BitsPerSample = 32) AndAlso
               Not (format.Encoding = WaveFormatEncoding.Pcm AndAlso format.BitsPerSample = 16) Then
                Throw New ArgumentException("RTP input needs a 32-bit float or 16-bit PCM working format")
            End If
            If port < 1 OrElse port > 65535 Then Throw New ArgumentOutOfRangeException(NameOf(port))
            _format = format
            _port = port
            Dim addr As IPAddress = Nothing
            _bindAddress = If(Not String.IsNullOrEmpty(bindAddress) AndAlso IPAddress.TryParse(bindAddress, addr), addr, IPAddress.Any)
            Dim grp As IPAddress = Nothing
            If Not String.IsNullOrEmpty(group) AndAlso IPAddress.TryParse(group, grp) AndAlso IsMulticast(grp) Then
                _group = grp
            End If
            _packetBuffer = New Byte(Math.Max(bufferSize, 1500) - 1) {}
        End Sub

        Public Property WaveFormat As WaveFormat Implements IWaveIn.WaveFormat
            Get
                Return _format
            End Get
            Set(value As WaveFormat)
                Throw New NotSupportedException("The working format is given to the constructor")
            End Set
        End Property

        ''' <summary>The sender of the last packet taken, "" before the first.</summary>
        Public ReadOnly Property SourceAddress As String = ""
        Public ReadOnly Property PacketsReceived As Long
        Public ReadOnly Property BytesReceived As Long
        Public ReadOnly Property PacketsLost As Long
        ''' <summary>Sample size of the stream in bits (16 or 24), 0 until known.</summary>
        Public ReadOnly Property SourceBitsPerSample As Integer
            Get
                Return _bytesPerSample * 8
            End Get
        End Property
        Public ReadOnly Property SourceChannels As Integer
            Get
                Return _channels
            End Get
        End Property
        ''' <summary>The port actually bound (the one given, or the one the system chose for 0).</summary>
        Public ReadOnly Property LocalPort As Integer
            Get
                Dim s = _socket
                If s Is Nothing Then Return _port
                Return CType(s.LocalEndPoint, IPEndPoint).Port
            End Get
        End Property

        Private Shared Function IsMulticast(addr As IPAddress) As Boolean
            If addr.AddressFamily <> AddressFamily.InterNetwork Then Return False
            Dim b = addr.GetAddressBytes()(0)
            Return b >= 224 AndAlso b <= 239
        End Function

        Public Sub StartRecording() Implements IWaveIn.StartRecording
            SyncLock _lock
                If _running Then Return
                Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
                Try
                    s.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
                    s.ReceiveBufferSize = Math.Max(s.ReceiveBufferSize, 1 << 20)
                    If _group IsNot Nothing Then
                        ' Bound to any address so that both the group's packets and unicast packets
                        ' sent to the port arrive; the group is joined on the bind interface.
                        s.Bind(New IPEndPoint(IPAddress.Any, _port))
                        Try
                            s.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, New MulticastOption(_group, _bindAddress))
                        Catch ex As SocketException
                            ' The interface may not carry multicast: join on the default one, and
                            ' failing that keep taking unicast on the port.
                            log.Warn("RTP: joining " & _group.ToString & " on " & _bindAddress.ToString & " failed (" & ex.Message & ")")
                            Try
                                If Not _bindAddress.Equals(IPAddress.Any) Then s.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.AddMembership, New MulticastOption(_group, IPAddress.Any))
                            Catch ex2 As SocketException
                                log.Error("RTP: cannot join " & _group.ToString & " (" & ex2.Message & "), receiving unicast on port " & _port & " only")
                            End Try
                        End Try
                    Else
                        s.Bind(New IPEndPoint(_bindAddress, _port))
                    End If
                    s.ReceiveTimeout = 500
                Catch
                    s.Close()
                    Throw
                End Try
                _socket = s
                _lastSequence = -1
                _bytesPerSample = 0
                _channels = 0
                _running = True
                _thread = New Thread(AddressOf ReceiveLoop) With {.IsBackground = True, .Name = "RTPAudioReceiver " & _port}
                _thread.Start()
                log.Info("RTP: listening on " & If(_group IsNot Nothing, _group.ToString & " via " & _bindAddress.ToString, _bindAddress.ToString) & ":" & _port)
            End SyncLock
        End Sub

        Public Sub StopRecording() Implements IWaveIn.StopRecording
            Dim t As Thread
            SyncLock _lock
                If Not _running Then Return
                _running = False
                t = _thread
                _thread = Nothing
                Try
                    If _group IsNot Nothing Then _socket.SetSocketOption(SocketOptionLevel.IP, SocketOptionName.DropMembership, New MulticastOption(_group, _bindAddress))
                Catch
                End Try
                _socket.Close()
                _socket = Nothing
            End SyncLock
            ' A handler may call StopRecording from the receive thread itself.
            If t IsNot Nothing AndAlso t IsNot Thread.CurrentThread Then t.Join(2000)
            RaiseEvent RecordingStopped(Me, New StoppedEventArgs())
        End Sub

        Private Sub ReceiveLoop()
            Dim s = _socket
            Dim remote As EndPoint = New IPEndPoint(IPAddress.Any, 0)
            While _running
                Dim len As Integer
                Try
                    len = s.ReceiveFrom(_packetBuffer, remote)
                Catch ex As SocketException When ex.SocketErrorCode = SocketError.TimedOut OrElse ex.SocketErrorCode = SocketError.WouldBlock
                    Continue While
                Catch ex As SocketException When ex.SocketErrorCode = SocketError.MessageSize OrElse ex.SocketErrorCode = SocketError.ConnectionReset
                    Continue While
                Catch ex As Exception
                    ' The socket was closed by StopRecording.
                    If _running Then log.Error("RTP receive error: " & ex.Message)
                    Exit While
                End Try
                Try
                    HandlePacket(_packetBuffer, len, CType(remote, IPEndPoint).Address)
                Catch ex As Exception
                    log.Error("RTP packet handling error: " & ex.Message)
                End Try
            End While
        End Sub

        ''' <summary>
        ''' Parses one RTP packet (RFC 3550) and hands its PCM on. Packets that are not RTP version
        ''' 2, that come late or twice, or whose payload does not fit the stream are dropped.
        ''' </summary>
        Private Sub HandlePacket(p() As Byte, len As Integer, sender As IPAddress)
            If len < 12 OrElse (p(0) >> 6) <> 2 Then Return
            Dim padding = (p(0) And &H20) <> 0
            Dim extension = (p(0) And &H10) <> 0
            Dim csrcCount = p(0) And &HF
            Dim payloadType = p(1) And &H7F
            ' 72-76 are RTCP packet types sent to the same port by some senders.
            If payloadType >= 72 AndAlso payloadType <= 76 Then Return
            Dim sequence = (CInt(p(2)) << 8) Or p(3)
            Dim timestamp = (CUInt(p(4)) << 24) Or (CUInt(p(5)) << 16) Or (CUInt(p(6)) << 8) Or p(7)
            Dim ssrc = (CUInt(p(8)) << 24) Or (CUInt(p(9)) << 16) Or (CUInt(p(10)) << 8) Or p(11)
            Dim offset = 12 + 4 * csrcCount
            If extension Then
                If offset + 4 > len Then Return
                offset += 4 + 4 * ((CInt(p(offset + 2)) << 8) Or p(offset + 3))
            End If
            Dim payloadEnd = len
            If padding Then payloadEnd -= p(len - 1)
            Dim payloadLen = payloadEnd - offset
            If payloadLen <= 0 Then Return

            ' A new source (or the first packet) starts the stream state again.
            If _lastSequence < 0 OrElse ssrc <> _lastSsrc Then
                _lastSsrc = ssrc
                _lastSequence = sequence
                _lastTimestamp = timestamp
                _lastPayloadLen = payloadLen
                _bytesPerSample = 0
                _channels = 0
                If payloadType = 10 Then
                    _bytesPerSample = 2 : _channels = 2
                ElseIf payloadType = 11 Then
                    _bytesPerSample = 2 : _channels = 1
                Else
                    ' Wait for the next packet in sequence to learn the frame size.
                    CountPacket(len, sender)
                    Return
                End If
            Else
                Dim delta = (sequence - _lastSequence) And &HFFFF
                If delta = 0 OrElse delta >= &H8000 Then Return ' late or repeated
                If delta > 1 Then _PacketsLost += delta - 1
                If _bytesPerSample = 0 AndAlso delta = 1 Then
                    Dim frames = (CLng(timestamp) - CLng(_lastTimestamp)) And &HFFFFFFFFL
                    If frames > 0 AndAlso _lastPayloadLen Mod frames = 0 Then DetectLayout(CInt(_lastPayloadLen \ frames))
                End If
                _lastSequence = sequence
                _lastTimestamp = timestamp
                _lastPayloadLen = payloadLen
            End If
            CountPacket(len, sender)
            If _bytesPerSample = 0 Then Return

            Dim frameBytes = _bytesPerSample * _channels
            Dim frameCount = payloadLen \ frameBytes
            If frameCount = 0 Then Return
            Dim outChannels = _format.Channels
            Dim samples = New Integer(frameCount * outChannels - 1) {}
            Dim n = 0
            For f = 0 To frameCount - 1
                Dim frameStart = offset + f * frameBytes
                For c = 0 To outChannels - 1
                    ' Mono goes to every channel; channels past the source's repeat its last one.
                    Dim i = frameStart + Math.Min(c, _channels - 1) * _bytesPerSample
                    ' Each sample becomes a signed 24-bit value.
                    If _bytesPerSample = 3 Then
                        samples(n) = ((CInt(p(i)) << 24) Or (CInt(p(i + 1)) << 16) Or (CInt(p(i + 2)) << 8)) >> 8
                    Else
                        samples(n) = ((CInt(p(i)) << 24) Or (CInt(p(i + 1)) << 16)) >> 8
                    End If
                    n += 1
                Next
            Next
            Dim out() As Byte
            Dim o As Integer
            If _format.Encoding = WaveFormatEncoding.IeeeFloat Then
                Dim floats = New Single(n - 1) {}
                For k = 0 To n - 1
                    floats(k) = samples(k) / 8388608.0F
                Next
                o = n * 4
                out = New Byte(o - 1) {}
                Buffer.BlockCopy(floats, 0, out, 0, o)
            Else
                Dim shorts = New Short(n - 1) {}
                For k = 0 To n - 1
                    shorts(k) = CShort(samples(k) >> 8)
                Next
                o = n * 2
                out = New Byte(o - 1) {}
                Buffer.BlockCopy(shorts, 0, out, 0, o)
            End If
            RaiseEvent DataAvailable(Me, New WaveInEventArgs(out, o))
        End Sub

        ''' <summary>
        ''' Picks sample size and channels from the bytes of one frame, preferring the working
        ''' format's channel count and L24 where both fit.
        ''' </summary>
        Private Sub DetectLayout(bytesPerFrame As Integer)
            Dim ch = _format.Channels
            If bytesPerFrame = 3 * ch Then
                _bytesPerSample = 3 : _channels = ch
            ElseIf bytesPerFrame = 2 * ch Then
                _bytesPerSample = 2 : _channels = ch
            ElseIf bytesPerFrame Mod 3 = 0 Then
                _bytesPerSample = 3 : _channels = bytesPerFrame \ 3
            ElseIf bytesPerFrame Mod 2 = 0 Then
                _bytesPerSample = 2 : _channels = bytesPerFrame \ 2
            Else
                Return
            End If
            log.Info("RTP: stream is L" & (_bytesPerSample * 8) & ", " & _channels & " channel(s)")
        End Sub

        Private Sub CountPacket(len As Integer, sender As IPAddress)
            _PacketsReceived += 1
            _BytesReceived += len
            _SourceAddress = sender.ToString()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            StopRecording()
        End Sub
    End Class

End Namespace
