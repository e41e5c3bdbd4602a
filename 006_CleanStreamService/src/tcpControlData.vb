Option Compare Text

Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.ServiceProcess
Imports CleanStreamPrototypes.CleanStreamPrototypes

''' <summary>
''' Wraps one accepted TcpClient. The constructor registers the connection in the shared registries
''' and starts an asynchronous read loop. Each chunk received is logged and relayed to the other
''' clients.
''' </summary>
Public Class tcpControlData
    Private _client As TcpClient
    Private data() As Byte
    Public Shared AllConnectedClients As System.Collections.Hashtable = New System.Collections.Hashtable()
    Public Shared AllConnectedClientList As List(Of tcpControlData) = New List(Of tcpControlData)
    Shared Event whocon(ByVal whoConnected As String)
    Shared Event whodiscon(ByVal whoDisconnected As String)
    Dim timerList As New List(Of InsertTimerData)

    Public messageReceived As String
    Public whoDisconnected As String
    Public whoConnected As String
    Public whologgedin As Boolean
    Public whologgedin_dst As Boolean
    Public whologgedin_src As Boolean
    Public is_crlf As Boolean
    ''' <summary>
    ''' Shared by every instance, so ProcessMessage relays only one message at a time across all
    ''' connections.
    ''' </summary>
    Public Shared messageLock As String = ""

    Private _subtoBuild As Boolean = False
    Public Property subtoBuild() As Boolean
        Get
            Return _subtoBuild
        End Get
        Set(ByVal Value As Boolean)
            _subtoBuild = Value
        End Set
    End Property

    Private _subtoExit As Boolean = False
    Public Property subtoExit() As Boolean
        Get
            Return _subtoExit
        End Get
        Set(ByVal Value As Boolean)
            _subtoExit = Value
        End Set
    End Property

    Public port As Integer
    Public id As String = Guid.NewGuid.ToString
    Public EncoderUnit As EncoderUnit
    Private _clientIP As String
    Public scheduler As Scheduler = New Scheduler
    Public datalogger As log4net.ILog
    Public log As log4net.ILog

    Public Sub New(ByVal client As TcpClient, ByVal unit As EncoderUnit, ByVal port As Integer, ByVal log As log4net.ILog)
        Me.log = log
        Me.EncoderUnit = unit
        _client = client
        ' This endpoint string serves three purposes: the registry key, the sender identity passed
        ' to broadcastmessage, and the match text for disconnectConnectedClient.
        _clientIP = client.Client.RemoteEndPoint.ToString()
        Me.port = port
        ' The Hashtable is added to first, so a duplicate key throws before the list entry is made
        ' and before any read starts.
        SyncLock AllConnectedClientList
            AllConnectedClients.Add(_clientIP, Me)
            AllConnectedClientList.Add(Me)
        End SyncLock

        whoConnected = _clientIP
        whologgedin = False

        RaiseEvent whocon(whoConnected)

        ' The buffer holds one receive-buffer's worth of data. ReceiveMessage re-arms BeginRead
        ' after each completion, so only one read is pending per connection.
        ReDim data(_client.ReceiveBufferSize - 1)
        _client.GetStream.BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
    End Sub

    Public Sub DumpQueuedCommand()

        scheduler.DumpScheduledTasks()
        Return

    End Sub

    ''' <summary>
    ''' This is the completion callback for BeginRead. A zero-byte read, or an IOException from
    ''' EndRead, is treated as a disconnect. A disconnect closes the socket, removes the client from
    ''' both registries and raises whodiscon. Otherwise the bytes are logged and relayed, and the
    ''' next read is started. Exceptions escaping the outer Try end the loop silently.
    ''' </summary>
    Public Sub ReceiveMessage(ByVal ar As IAsyncResult)
        Try
            If _client.Connected Then
                Dim received As Integer
                SyncLock (_client.GetStream)
                    Try
                        received = _client.GetStream.EndRead(ar)
                    Catch ex As IO.IOException
                        received = 0 ' the peer reset the connection: a disconnect
                    End Try
                End SyncLock
                If received < 1 Then
                    _client.Close()

                    whoDisconnected = _clientIP

                    SyncLock AllConnectedClientList
                        AllConnectedClients.Remove(_clientIP)
                        ' The entry is matched by endpoint text rather than by reference. The loop
                        ' stops at the first match, so removing from the list while looping stays
                        ' safe.
                        For i = 0 To AllConnectedClientList.Count - 1
                            If AllConnectedClientList(i)._clientIP = _clientIP Then
                                AllConnectedClientList.RemoveAt(i)
                                Exit For
                            End If
                        Next
                    End SyncLock

                    _clientIP = Nothing

                    RaiseEvent whodiscon(whoDisconnected)
                    Return
                End If

                Try
                    ' The array is trimmed to the bytes actually read. For example, received = 5
                    ' copies data(0..4), so leftover bytes from an earlier, longer read are never
                    ' relayed.
                    Dim tempdata(received - 1) As Byte
                    Array.Copy(data, tempdata, received)

                    Dim ipAddress As IPAddress
                    ipAddress = IPAddress.Parse((CType(_client.Client.LocalEndPoint, IPEndPoint)).Address.ToString)

                    log.Info("[TCP RX]:" + _client.Client.RemoteEndPoint.ToString + " - " + System.Text.Encoding.UTF8.GetString(Helpers.ConvertNonAscii(tempdata), 0, received))

                    ProcessMessage(tempdata, _clientIP, ipAddress.ToString)

                Catch ex As Exception
                End Try

                ' The read is re-armed even when processing threw, so a message that fails to log
                ' or relay does not end the connection. The check runs under the stream lock, in
                ' case the socket closed meanwhile.
                SyncLock _client.GetStream
                    If _client.Connected Then
                        _client.GetStream.BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
                    End If
                End SyncLock
            End If
        Catch Ex As Exception
        End Try

    End Sub

    ''' <summary>
    ''' Text is ASCII-encoded, so characters outside ASCII are sent as '?'. The write runs under the
    ''' stream lock and only while the client is connected. Any failure is ignored.
    ''' </summary>
    Public Sub SendMessage(ByVal message As String)
        Try
            Dim outStream As NetworkStream
            SyncLock (_client.GetStream)
                outStream = _client.GetStream()
                Dim txData As Byte() = System.Text.Encoding.ASCII.GetBytes(message)
                If _client.Connected Then
                    log.Info("[TCP TX] - " + _client.Client.RemoteEndPoint.ToString + " - " + System.Text.Encoding.UTF8.GetString(Helpers.ConvertNonAscii(txData), 0, txData.Length))
                    outStream.Write(txData, 0, txData.Length)
                    outStream.Flush()
                End If
            End SyncLock
        Catch ex As Exception
            Return
        End Try
    End Sub

    ''' <summary>
    ''' This acts on the shared registries, not on this instance. It closes every client, removes
    ''' each one from the table by its endpoint text and raises whodiscon once per client. It then
    ''' empties the list.
    ''' </summary>
    Public Sub purgeConnectedClients()

        SyncLock AllConnectedClientList
            For i = 0 To AllConnectedClientList.Count - 1 Step 1
                Dim tcpd As tcpControlData = AllConnectedClientList.Item(i)
                Try
                    tcpd._client.Close()
                    tcpControlData.AllConnectedClients.Remove(tcpd.whoConnected)

                    Me.whoDisconnected = tcpd.whoConnected
                    RaiseEvent whodiscon(whoDisconnected)
                Catch ex As Exception

                End Try
            Next
            AllConnectedClientList.Clear()
        End SyncLock

    End Sub

    Public Sub disconnectConnectedClient(ip As String, port As String)

        SyncLock AllConnectedClientList
            For i = 0 To AllConnectedClientList.Count - 1 Step 1
                Dim tcpd As tcpControlData = AllConnectedClientList.Item(i)
                If tcpd.whoConnected = (ip + ":" + port) Then
                    tcpd._client.Close()
                    tcpControlData.AllConnectedClients.Remove(ip + ":" + port)
                    AllConnectedClientList.RemoveAt(i)

                    Me.whoDisconnected = ip + ":" + port
                    RaiseEvent whodiscon(whoDisconnected)
                    Exit For
                End If
            Next
        End SyncLock

    End Sub

    Public Sub ProcessMessage(ByVal message As Byte(), ByVal theIP As String, ByVal ip As String)
        SyncLock messageLock
            broadcastmessage(message, theIP)
        End SyncLock
    End Sub

    ''' <summary>
    ''' Only the Hashtable entry is removed here. The list entry stays until a read reports the
    ''' disconnect.
    ''' </summary>
    Public Sub stop_server()
        _client.Close()
        SyncLock AllConnectedClientList
            AllConnectedClients.Remove(_clientIP)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The list is copied under the lock, so the writes happen without holding it. If the sender is
    ''' not registered (from is Nothing), every client except the sender receives the message,
    ''' whatever its port. A failure on one client is caught, so the remaining clients still receive
    ''' the message.
    ''' </summary>
    Shared Sub broadcastmessage(ByVal msg As Byte(), ByVal sender As String, Optional subclass As String = "")
        ' Relayed only to the other clients of the sender's own data port.
        Dim clients As tcpControlData()
        SyncLock AllConnectedClientList
            clients = AllConnectedClientList.ToArray()
        End SyncLock
        Dim from As tcpControlData = Array.Find(clients, Function(x) x.whoConnected = sender)
        For i = 0 To clients.Length - 1 Step 1
            Try
                Dim tcpd As tcpControlData = clients(i)
                If tcpd.whoConnected <> sender AndAlso (from Is Nothing OrElse tcpd.port = from.port) Then

                    ' A non-empty subclass that names an existing property acts as a Boolean
                    ' filter. For example, "subtoBuild" reaches only clients whose subtoBuild is
                    ' True. An empty or unknown name sends to every client that qualified above.
                    If subclass <> "" And Not tcpd.GetType.GetProperty(subclass) Is Nothing Then

                        If CBool(tcpd.GetType.GetProperty(subclass).GetValue(tcpd)) Then
                            Dim clientStream As NetworkStream = tcpd._client.GetStream
                            tcpd.log.Info("[TCP TX] - " + tcpd._client.Client.RemoteEndPoint.ToString + " - " + System.Text.Encoding.UTF8.GetString(Helpers.ConvertNonAscii(msg), 0, msg.Length))
                            clientStream.Write(msg, 0, msg.Length)
                            clientStream.Flush()
                        End If
                    Else
                        Dim clientStream As NetworkStream = tcpd._client.GetStream
                        tcpd.log.Info("[TCP TX] - " + tcpd._client.Client.RemoteEndPoint.ToString + " - " + System.Text.Encoding.UTF8.GetString(Helpers.ConvertNonAscii(msg), 0, msg.Length))
                        clientStream.Write(msg, 0, msg.Length)
                        clientStream.Flush()
                    End If

                End If

            Catch ex As Exception

            End Try
        Next
    End Sub

    ''' <summary>
    ''' The sender is expected to be an InsertTimerData. Its message is relayed as coming from its
    ''' stored address, and the timer is then disposed, so each timer delivers one relay.
    ''' </summary>
    Private Sub InsertTickHandlerData(sender As Object, e As EventArgs)
        Dim timer As InsertTimerData = CType(sender, InsertTimerData)
        broadcastmessage(timer.msg, timer.theip)
        timer.Dispose()
    End Sub

End Class
