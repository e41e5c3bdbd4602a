' Accepts TCP clients and UDP datagrams for an encoder unit, and measures how fast audio data
' arrives. Each accepted TCP connection gets a reader that registers itself in two shared
' collections keyed by its remote "ip:port" string. The reader then loops on asynchronous reads,
' raising an event per chunk until the peer disconnects. The UDP relay binds a receive port and
' forwards every datagram it gets to a fixed address and port, and changes to its enabled flag are
' announced over TCP and through a websocket event. The sample-rate counter turns byte or sample
' counts into measured rates over ten-minute windows. Option Compare Text makes the string
' comparisons used to match client endpoints case-insensitive.
Option Compare Text

Imports System.Net.Sockets
Imports System.Text
Imports System.Net
Imports System.IO
Imports System.Media
Imports System.Web
Imports NAudio.Wave
Imports CleanStreamPrototypes
Imports System.Threading
Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports CleanStreamService.dataBridge
Imports CleanStreamService.edge

''' <summary>
''' Wraps one connected TcpClient. Both constructors register the instance before arming the first
''' read, so the disconnect path in ReceiveMessage always has entries to remove.
''' </summary>
Public Class tcpClientServer
    Dim _client As TcpClient
    Dim _clientIP As String
    Dim data As Byte()
    Public port As Integer
    ''' <summary>
    ''' Each instance gets a fresh GUID; it is not the key used in the shared collections.
    ''' </summary>
    Public id As String = System.Guid.NewGuid().ToString()
    Public log As log4net.ILog

    ''' <summary>
    ''' Keyed by the remote endpoint string; Hashtable.Add throws if the same "ip:port" is
    ''' registered twice. Both collections are updated together under a lock on
    ''' AllConnectedClientList.
    ''' </summary>
    Public Shared AllConnectedClients As New Hashtable
    Public Shared AllConnectedClientList As New System.Collections.Generic.List(Of tcpClientServer)

    ''' <summary>
    ''' Handlers receive a private copy sized to exactly the bytes read, so they may keep it after
    ''' the buffer is reused.
    ''' </summary>
    Public Event dataReceived(ByVal data() As Byte, length As Integer)
    Public Sub New(ByVal client As TcpClient, port As Integer, log As log4net.ILog)
        Me.log = log
        _client = client
        _clientIP = client.Client.RemoteEndPoint.ToString
        Me.port = port
        SyncLock AllConnectedClientList
            AllConnectedClients.Add(_clientIP, Me)
            AllConnectedClientList.Add(Me)
        End SyncLock
        ' ReDim with an upper bound of size minus one gives exactly ReceiveBufferSize bytes,
        ' matching the count passed to BeginRead.
        ReDim data(_client.ReceiveBufferSize - 1)
        'Asynchronously read data from client
        _client.GetStream.BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
    End Sub

    ''' <summary>
    ''' Same as the constructor above except log stays Nothing, so ReceiveMessage and SendMessage
    ''' skip all logging.
    ''' </summary>
    Public Sub New(ByVal client As TcpClient, port As Integer)
        _client = client
        _clientIP = client.Client.RemoteEndPoint.ToString
        Me.port = port
        SyncLock AllConnectedClientList
            AllConnectedClients.Add(_clientIP, Me)
            AllConnectedClientList.Add(Me)
        End SyncLock
        ReDim data(_client.ReceiveBufferSize - 1)
        'Asynchronously read data from client
        _client.GetStream.BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)

    End Sub


    Public Shared messageLock As String = ""

    'Handler to handle incoming messages asynchronously
    Public Sub ReceiveMessage(ByVal ar As IAsyncResult)
        ' Each completed read either ends the connection (zero bytes or an IOException) or hands
        ' the data on and arms the next read on the same buffer. The chain of callbacks stops as
        ' soon as no new BeginRead is issued. Any other exception is swallowed, which also ends
        ' the chain.
        Try
            If _client.Connected Then
                Dim bytesRead As Integer
                ' TcpClient.GetStream returns the same NetworkStream each time, so this lock is
                ' shared with SendMessage and keeps EndRead and writes from interleaving.
                SyncLock _client.GetStream()
                    Try
                        bytesRead = _client.GetStream.EndRead(ar)
                    Catch ex As IOException
                        bytesRead = 0 ' the peer reset the connection: a disconnect
                    End Try
                End SyncLock

                'If read 0 bytes client has disconnected
                If bytesRead < 1 Then
                    ' Disconnect path: close the socket, drop this client from both shared
                    ' collections, and return without re-arming, which ends the read loop.
                    _client.Close()
                    SyncLock AllConnectedClientList
                        AllConnectedClients.Remove(_clientIP)

                        ' Matches by endpoint string and removes only the first match, mirroring
                        ' the single Add in the constructor.
                        For intDx As Integer = 0 To AllConnectedClientList.Count - 1
                            If AllConnectedClientList(intDx)._clientIP = _clientIP Then
                                AllConnectedClientList.RemoveAt(intDx)
                                Exit For
                            End If
                        Next
                    End SyncLock

                    ' Clearing the endpoint lets purgeConnectedClients skip the hashtable removal
                    ' for a client that has already left.
                    _clientIP = Nothing
                    Return
                End If

                'Otherwise read the amount of data specified by bytesRead
                Try
                    ' contains bytesRead bytes of data 
                    Dim tempByte = New Byte(bytesRead - 1) {}
                    ' The copy is required because the next BeginRead overwrites data while
                    ' handlers may still be using the bytes.
                    Array.Copy(data, tempByte, bytesRead)

                    Dim localIP As System.Net.IPAddress

                    localIP = IPAddress.Parse(CType(_client.Client.LocalEndPoint, System.Net.IPEndPoint).Address.ToString())

                    If log IsNot Nothing Then
                        ' The log text decodes the first bytesRead bytes of the ConvertNonAscii
                        ' result, not the raw bytes.
                        log.Info("[TCP RX]:" &
                             _client.Client.RemoteEndPoint.ToString & " - " &
                        System.Text.Encoding.UTF8.GetString(ConvertNonAscii(tempByte), 0, bytesRead))

                    End If

                    ' Handlers run on the I/O callback thread before the next read is armed, so a
                    ' slow handler delays reception. A handler exception is caught below and the
                    ' loop still continues.
                    RaiseEvent dataReceived(tempByte, bytesRead)

                Catch ex As Exception

                End Try

                SyncLock _client.GetStream()
                    ' The next read is armed only while connected; otherwise the loop ends quietly
                    ' without touching the registries.
                    If _client.Connected Then
                        'Asynchronously wait to receive message
                        _client.GetStream.BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
                    End If
                End SyncLock
            End If

        Catch ex As Exception

        End Try

    End Sub

    'Send a message to connected client
    Public Sub SendMessage(ByVal message As String)
        ' Encoding.ASCII turns every non-ASCII character into '?'. Any write failure is swallowed
        ' and the caller gets no signal.
        Try
            '  Code will stall here until you are unlocked due to a sync issue between BeginRead and EndRead
            SyncLock _client.GetStream

                Dim stream As NetworkStream = _client.GetStream
                Dim sendBytes As [Byte]() = Encoding.ASCII.GetBytes(message)

                If _client.Connected Then
                    If log IsNot Nothing Then log.Info("[TCP TX] - " & _client.Client.RemoteEndPoint.ToString & " - " & System.Text.Encoding.UTF8.GetString(ConvertNonAscii(sendBytes), 0, sendBytes.Length))
                    stream.Write(sendBytes, 0, sendBytes.Length)
                    stream.Flush()
                End If
            End SyncLock
        Catch ex As Exception

        End Try


    End Sub

    ''' <summary>
    ''' Works on the shared registry, not on this instance: it closes every client, removes those
    ''' that still have an endpoint from the hashtable, and then empties the list.
    ''' </summary>
    Public Sub purgeConnectedClients()


        For i As Integer = 0 To AllConnectedClientList.Count - 1
            Dim tcpcl As tcpClientServer = AllConnectedClientList(i)
            Try
                tcpcl._client.Close()
                If tcpcl._clientIP IsNot Nothing Then AllConnectedClients.Remove(tcpcl._clientIP)

            Catch ex As Exception

            End Try
        Next
        AllConnectedClientList.Clear()

    End Sub
    Public Sub disconnectConnectedClient(ip As String, port As String)

        For i As Integer = 0 To AllConnectedClientList.Count - 1
            If AllConnectedClientList(i)._clientIP = ip & ":" & port Then
                AllConnectedClientList(i)._client.Close()
                AllConnectedClients.Remove(ip & ":" & port)
                AllConnectedClientList.RemoveAt(i)
                Exit For
            End If
        Next
    End Sub
    ''' <summary>
    ''' Closes this connection and removes only its hashtable key; the list entry is left for the
    ''' caller to remove, as tcpServerData.StopListening does.
    ''' </summary>
    Public Sub stop_server()
        _client.Close()
        AllConnectedClients.Remove(_clientIP)
    End Sub

End Class

''' <summary>
''' Listens on all interfaces for one port. Listen must succeed before ListenStart, which blocks
''' while wrapping each accepted socket in a tcpControlData. StopListening ends that loop by
''' stopping the listener.
''' </summary>
Public Class tcpServerData

    Public port As Integer
    Dim listener As TcpListener

    ''' <summary>
    ''' This is an instance field, so the list only ever holds the instance added in the
    ''' constructor.
    ''' </summary>
    Public all_servers As New List(Of tcpServerData)
    Public stop_server As Boolean = False
    Public Event ListenFail()
    Public form As EncoderUnit
    Public datalogger As log4net.ILog
    Public log As log4net.ILog
    Public id As String = Guid.NewGuid.ToString
    ''' <summary>
    ''' Every accepted client is appended here; nothing in this class removes entries except by way
    ''' of StopListening's shared-list check.
    ''' </summary>
    Public connectedclients As New List(Of tcpControlData)


    Public Sub New(port As Integer, form As EncoderUnit, Optional guid As String = Nothing)

        Me.port = port
        Me.form = form

        ' The logger name is built from the generated id before any guid argument replaces it, so
        ' the log name never reflects the passed guid.
        log = log4net.LogManager.GetLogger("TCPAppender" & id)
        log4net.Config.BasicConfigurator.Configure()
        Logger4net.SetLevel("TCPAppender" & id, "INFO")

        ' All instances write to the same tcpdataserver.log file under the application's logs\tcp
        ' folder.
        Dim tcpAppender As log4net.Appender.IAppender = Logger4net.CreateFileAppender("TCPAppender_" & id, AppDomain.CurrentDomain.BaseDirectory &
                                                            "\logs\tcp\tcpdataserver.log")
        Logger4net.AddAppender2(log, tcpAppender)

        If guid IsNot Nothing Then
            id = guid
        End If

        ' The listener is created here but does not accept connections until Listen calls Start.
        listener = New TcpListener(IPAddress.Any, port)
        all_servers.Add(Me)
    End Sub

    Public Sub DumpQueuedCommand()
        connectedclients.ForEach(Sub(x)
                                     x.DumpQueuedCommand()
                                 End Sub)
    End Sub
    ''' <summary>
    ''' Reports a failed Start, such as a port already in use, through the return value; the
    ''' ListenFail event is not raised here.
    ''' </summary>
    Public Function Listen() As Boolean

        Try
            listener.Start()

        Catch
            Return False
        End Try
        Return True
    End Function

    Public Sub ListenStart()

        Try


            ' Blocks the calling thread indefinitely. The loop only ends when AcceptTcpClient
            ' throws, for example after StopListening stops the listener, and that exception is
            ' swallowed.
            While (True)

                ' Each accepted client shares this server's form, port and logger.
                connectedclients.Add(New tcpControlData(listener.AcceptTcpClient, form, port, log))

            End While
        Catch
        End Try
        listener.Stop()
    End Sub
    Public Sub StopListening()
        ' Stopping the listener makes a blocked AcceptTcpClient in ListenStart throw, which ends
        ' that loop.
        listener.Stop()
        listener.Stop()
        listener.Server.Close()
        For Each client In connectedclients
            SyncLock tcpControlData.AllConnectedClientList
                ' stop_server is called only if the client was still in the shared list, so
                ' clients already removed elsewhere are not stopped twice.
                If tcpControlData.AllConnectedClientList.Remove(client) Then client.stop_server()
            End SyncLock
        Next
    End Sub
End Class

''' <summary>
''' A timer that carries the payload and address it should act on; the tick handler casts the sender
''' back to read msg.
''' </summary>
Public Class InsertTimerData
    Inherits Timers.Timer
    Public msg() As Byte
    Public theip As String
    Public Sub New(ByVal msg() As Byte, ByVal theip As String)
        Me.msg = msg
        Me.theip = theip
    End Sub
End Class

''' <summary>
''' Relays UDP: Start binds the receive port, and each datagram received is logged and resent
''' through a separate client to _SendAddress:_TXPORT while Enabled.
''' </summary>
Public Class UDPSeverData
    Implements IDisposable
    Public receivingUdpClient As UdpClient
    Public RemoteIpEndPoint As IPEndPoint = New IPEndPoint(IPAddress.Any, 0)
    Dim SocketNO As Integer
    Private disposedValue As Boolean = False
    Public EncoderUnit As EncoderUnit
    Public _RXPORT As Integer
    Public _TXPORT As Integer
    Public _SendAddress As String
    Public id As String = ""
    Dim bytCommand As Byte() = {}
    Private udpClient As New UdpClient
    Public scheduler As New Scheduler
    Public datalogger As log4net.ILog
    Public log As log4net.ILog

    Public ControlID As Integer


    Public Enabled As Boolean = True
    Public Event SendWebsocketUpdate(ByVal str As String)

    ''' <summary>
    ''' Inside this constructor, id means the parameter, so instances created without one share the
    ''' logger name "UDPAppender".
    ''' </summary>
    Public Sub New(ByVal rxport As Integer, ByVal txport As Integer,
                   ByVal txaddress As String, ByVal unit As EncoderUnit,
                   ByVal controlid As Integer, ByVal enabled As Boolean,
                   Optional id As String = Nothing)

        If id Is Nothing Then
            Me.id = System.Guid.NewGuid.ToString
        Else
            Me.id = id
        End If

        _RXPORT = rxport
        _TXPORT = txport
        _SendAddress = txaddress

        Me.EncoderUnit = unit
        ControlID = controlid


        log = log4net.LogManager.GetLogger("UDPAppender" & id)
        log4net.Config.BasicConfigurator.Configure()
        Logger4net.SetLevel("UDPAppender" & id, "INFO")

        Dim udpAppender As log4net.Appender.IAppender = Logger4net.CreateFileAppender("UDPAppender_" & id, AppDomain.CurrentDomain.BaseDirectory &
                                                              "\logs\udp\udpdataserver_" & rxport &
                                                              "_" & txaddress.Replace(":", "_") &
                                                              "_" & txport & ".log")
        Logger4net.AddAppender2(log, udpAppender)

        If id IsNot Nothing Then
            Me.id = id
        End If

        ' The field starts True, so passing True sends nothing. Passing False flips the flag and
        ' broadcasts the status during construction.
        Me.Enable = enabled


    End Sub
    Public Property Enable As Boolean
        Get
            Return Enabled
        End Get
        Set(value As Boolean)

            ' Acts only on a real change. For example, playerid 3, ControlID 2 and disabling
            ' produce "STATUS DELAY_3.UDPDATAPORT.2.ENABLE=0" followed by CRLF.
            If value <> Enabled Then
                Enabled = value
                Dim str As String = "STATUS DELAY_" & EncoderUnit.playerid & ".UDPDATAPORT." & ControlID & ".ENABLE=" & Convert.ToInt32(value).ToString & vbCrLf

                tcpControl.broadcastmessage(str, "")


                Dim message As New JArray
                ' The wsudp value is a JSON text embedded as a string, not a nested object. Enable
                ' is concatenated, so it appears as "True" or "False".
                message.Add(New JObject(New JProperty("wsudp", "{""guid"":""" & id & """, ""enabled"":""" & Enable & """}")))

                RaiseEvent SendWebsocketUpdate(message.ToString)
            End If
        End Set
    End Property

    Public Sub BuildLoggerConfig()

    End Sub
    ''' <summary>
    ''' ReuseAddress and ExclusiveAddressUse are set before Bind so other sockets can share the
    ''' receive port. Any failure disposes the object, which nulls both clients, so later SendMsg
    ''' calls do nothing.
    ''' </summary>
    Public Sub Start()

        Try

            ' Bind port to listen to
            Dim RxIPEndPoint As IPEndPoint = New IPEndPoint(IPAddress.Any, _RXPORT)
            log.Info("Creating IP EndPoint - 0.0.0.0:" & _RXPORT)

            receivingUdpClient = New UdpClient()
            log.Info("Creating UDPClient")
            receivingUdpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            log.Info("Set Socket ReuseAddress to True")
            receivingUdpClient.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ExclusiveAddressUse, False)
            log.Info("Set Socket Exclusive Use to False")

            receivingUdpClient.Client.Bind(RxIPEndPoint)
            receivingUdpClient.BeginReceive(New AsyncCallback(AddressOf OnUdpData), receivingUdpClient)
            log.Info("Register CallBack")
        Catch ex As Exception
            Dispose()

        End Try

    End Sub
    Public Sub StopListening()

        ' Closing completes the pending BeginReceive; its EndReceive then throws, the error is
        ' logged, and no new receive is armed.
        receivingUdpClient.Close()

    End Sub
    ''' <summary>
    ''' Sends to the configured target on each call, and only while enabled and not closed.
    ''' </summary>
    Public Sub SendMsg(ByVal msg() As Byte)
        If Enabled AndAlso udpClient IsNot Nothing Then
            udpClient.Send(msg, msg.Length, _SendAddress, _TXPORT)
            log.Info("[UDP TX]:" & _SendAddress & ":" & _TXPORT & " - " & Encoding.UTF8.GetString(msg))
        End If
    End Sub

    Public Sub DumpQueuedCommand()

        scheduler.DumpScheduledTasks()


    End Sub

    ''' <summary>
    ''' The next receive is armed inside the Try after the datagram has been forwarded, so any
    ''' exception, including one from SendMsg, stops the receive loop for good.
    ''' </summary>
    Public Sub OnUdpData(result As IAsyncResult)
        Try
            ' This is what had been passed into BeginReceive as the second parameter:
            Dim socket As UdpClient = TryCast(result.AsyncState, UdpClient)
            ' Points towards whoever had sent the message:
            Dim source As New IPEndPoint(0, 0)
            ' Get the actual message and fill out the source:
            Dim message As Byte() = socket.EndReceive(result, source)

            log.Info("[UDP RX]:" & Encoding.UTF8.GetString(message))
            SendMsg(message)
            ' Schedule the next receive operation once reading is done:
            socket.BeginReceive(New AsyncCallback(AddressOf OnUdpData), socket)
        Catch e As Exception
            log.Error("[OnUdpData]:" & e.Message)
        End Try


    End Sub
    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' Close tests each client for Nothing before closing it and then clears it, so repeated
        ' disposal closes nothing twice.
        If Not Me.disposedValue Then

            log.Error("Disposing")
            If disposing Then
                Close()
                ' free other state (managed objects).
            End If
            ' free your own state (unmanaged objects).
            ' set large fields to null.
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' do not change this code.  put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
    Public Sub Close()
        If receivingUdpClient IsNot Nothing Then
            receivingUdpClient.Close()
            receivingUdpClient = Nothing
        End If
        If udpClient IsNot Nothing Then
            udpClient.Close()
            udpClient = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Stops the timer before sending so it cannot fire again, then disposes it after the payload
    ''' has gone out.
    ''' </summary>
    Private Sub InsertTickHandlerData(ByVal sender As Object, ByVal e As EventArgs)
        Dim timer As InsertTimerData = CType(sender, InsertTimerData)
        timer.Stop()
        Me.SendMsg(timer.msg)
        timer.Dispose()
    End Sub
End Class
''' <summary>
''' Plain settings record holding the same values the UDPSeverData constructor takes; a new GUID is
''' generated when none is given.
''' </summary>
Public Class UDPPairs


    Public _rxport As Integer
    Public _txport As Integer
    Public _txaddress As String
    Public id As String = ""
    Public ControlID As Integer = 0
    Public enabled As Boolean = True
    Public Sub New(rxport As Integer, txport As Integer,
                   txaddress As String, controlid As Integer,
                   enable As Boolean, Optional guid As String = Nothing)

        If guid Is Nothing Then
            id = System.Guid.NewGuid.ToString
        Else
            id = guid
        End If
        enabled = enable
        _rxport = rxport
        _txport = txport
        _txaddress = txaddress
        ControlID = controlid
    End Sub
End Class


Public Class PauseAndExecuter

    ''' <summary>
    ''' Waits without blocking a thread, then runs the action on the continuation; exceptions from
    ''' the action surface through the returned Task. A timeout of -1 waits forever.
    ''' </summary>
    Public Async Function Execute(action As Action, timeoutInMilliseconds As Integer) As Task

        Await Task.Delay(timeoutInMilliseconds)
        action()
    End Function
End Class

''' <summary>
''' Pairs an MP3 writer with its identifier and whether it serves a live or a post stream.
''' </summary>
Public Class PlayerLameClass
    Public Enum StreamType
        LIVE
        POST
    End Enum
    Public lame As LameMP3FileWriter
    Public guid As String
    Public client As String ' only used in post
    Public _streamtype As StreamType = StreamType.LIVE ' default to it being live
    Public Sub New(lame As LameMP3FileWriter, guid As String, type As StreamType)
        Me.lame = lame
        Me.guid = guid
        _streamtype = type
    End Sub
End Class

Public Class sampleRateInCounter

    Public twentyfourshours As New TimeSpan(1, 0, 0, 0, 0)
    Public minuteinterval As Integer = 10
    ''' <summary>
    ''' 60000 ms times 10 gives a 600,000 ms window. It is multiplied by multipler, the expected
    ''' units per millisecond at 48 kHz, to get the count that closes a window.
    ''' </summary>
    Public interval As Integer = 60000 * minuteinterval
    Public start As New DateTime

    Public _intervalSampleRate As Long
    Public lastSamplerate As Integer = 48000

    ''' <summary>
    ''' 60 / 10 * 24 = 144 records, one per ten minutes over 24 hours.
    ''' </summary>
    Public sampleRateRecordQueue As New FixedSizedQueue(Of sampleRateRecord) With {.Limit = CInt(60 / minuteinterval * 24)}

    Public multipler As Integer = 0

    Public globalcounter As Integer = 0
    Public firstTime As Boolean = True

    Public samples As Boolean = False ' if global is false globalcounter represents bytes

    Public _waveformat As NAudio.Wave.WaveFormat

    Public log As log4net.ILog
    Public logPrefix As String

    Public Sub New(waveformat As NAudio.Wave.WaveFormat,
              ByRef log As log4net.ILog,
                   logPrefix As String,
                   Optional filestore As List(Of sampleRateRecord) = Nothing,
                   Optional samples As Boolean = False
                   )

        Me.log = log
        Me.logPrefix = logPrefix
        ' Restores saved records, then pads with 48000 entries spaced ten minutes after the last
        ' saved time. For example, 100 saved records get 44 padding entries, and a full or
        ' oversized store gets none.
        If filestore IsNot Nothing AndAlso filestore.Count > 0 Then

            For x As Integer = 0 To filestore.Count - 1
                sampleRateRecordQueue.Enqueue(filestore(x))
            Next
            Dim balance As Integer = sampleRateRecordQueue.Limit - filestore.Count
            If balance > 0 Then
                Dim lastDate As Date = filestore(filestore.Count - 1).recordedTime.Add(New TimeSpan(0, 10, 0))
                For x As Integer = 0 To balance - 1
                    sampleRateRecordQueue.Enqueue(New sampleRateRecord(48000, 48000, lastDate))
                    lastDate = lastDate.Add(New TimeSpan(0, 10, 0))

                Next
            End If
        Else
            ' Without saved data, the queue is filled with default 48000 records starting 24 hours
            ' ago in local time.
            create24HourTimeStamps()
        End If

        Me.samples = samples
        _waveformat = waveformat
        ' For byte counts, 16-bit uses 192 = 48 frames/ms × 4 bytes and 32-bit uses 384 = 48 × 8,
        ' both assuming two channels. Other formats use 48 × BlockAlign, for example 24-bit stereo
        ' gives 48 × 6 = 288.
        If samples Then
            multipler = 48
        ElseIf waveformat.BitsPerSample = 16 Then
            multipler = 192
        ElseIf waveformat.BitsPerSample = 32 Then
            multipler = 384
        Else
            multipler = 48 * waveformat.BlockAlign
        End If

    End Sub
    ''' <summary>
    ''' Returns a snapshot copy, so callers cannot change the queue through it.
    ''' </summary>
    Public ReadOnly Property getSampleRate As List(Of sampleRateRecord)
        Get
            Return sampleRateRecordQueue.q.ToList
        End Get
    End Property
    Public Sub create24HourTimeStamps()
        Dim currentDate As DateTime = DateTime.Now.Subtract(New TimeSpan(24, 0, 0))
        ' 0 To 144 is inclusive, so this enqueues 145 records in ten-minute steps.
        For x As Double = 0 To (60 / minuteinterval * 24)
            sampleRateRecordQueue.Enqueue(New sampleRateRecord(48000, 48000, currentDate))
            currentDate = currentDate.Add(New TimeSpan(0, 10, 0))
        Next

    End Sub

    Public Function addSamples(count As Integer, write As Long) As Boolean

        Dim utcnow As Date = Date.UtcNow
        ' A zero counter means a new window has begun, so this call's time becomes the window
        ' start.
        If globalcounter = 0 Then
            start = utcnow
        End If
        globalcounter += count
        ' With 16-bit data the threshold is 600,000 × 192 = 115,200,000 bytes, which still fits in
        ' an Integer.
        If globalcounter >= interval * multipler Then
            Dim sr As sampleRateRecord = Nothing


            Dim actualTime As Double = utcnow.Subtract(start).TotalMilliseconds
            If samples Then
                sr = New sampleRateRecord(globalcounter / actualTime * 1000, globalcounter / actualTime * 1000)

            ElseIf _waveformat.BitsPerSample = 16 Then
                ' Dividing by 2 and then 2 converts bytes to 4-byte frames. For example,
                ' 115,200,000 bytes over 600,000 ms give 28,800,000 / 600,000 × 1000 = 48,000 Hz.
                sr = New sampleRateRecord(((((globalcounter / 2) / 2) / actualTime) * 1000), (((globalcounter / 2) / 2) / actualTime) * 1000)
            ElseIf _waveformat.BitsPerSample = 32 Then
                ' Dividing by 2 and then 4 converts bytes to 8-byte frames (two 32-bit channels).
                sr = New sampleRateRecord(((((globalcounter / 2) / 4) / actualTime) * 1000), (((globalcounter / 2) / 4) / actualTime) * 1000)
            Else
                sr = New sampleRateRecord(globalcounter / _waveformat.BlockAlign / actualTime * 1000, globalcounter / _waveformat.BlockAlign / actualTime * 1000)
            End If


            sampleRateRecordQueue.Enqueue(sr)
            lastSamplerate = sr.sampleRate
            ' Serialisation and logging run on their own thread so the audio path calling
            ' addSamples is not held up.
            Dim thread As New Thread(Sub()
                                         log.Debug(logPrefix & JsonConvert.SerializeObject(sr).ToString)
                                     End Sub)
            thread.Start()
            ' Resetting the counter makes the next call stamp a new start. Callers get True only
            ' on calls that closed a window.
            globalcounter = 0
            Return True
        End If
        Return False
    End Function
End Class
