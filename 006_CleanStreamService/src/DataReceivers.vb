Option Compare Text
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' What the receive side of every data channel keeps: its port, whether it runs, logging, and
''' the access list (ip/mask pairs) of senders it takes data from. An empty list takes every sender.
''' </summary>
Public MustInherit Class dataReceiveBase
    Implements dChannelReceive

    Public id As String
    ''' <summary>
    ''' Shared run flag: the blocking loops in connect keep going while it is True, disconnect
    ''' clears it first, and isConnected reports it.
    ''' </summary>
    Protected running As Boolean
    Public Event dataReceived(data() As Byte, length As Integer) Implements dChannelReceive.dataReceived

    Protected Sub New(port As Integer, id As String)
        Me.port = port
        Me.id = id
    End Sub

    Public MustOverride Sub connect() Implements dChannelReceive.connect
    Public MustOverride Sub disconnect() Implements dChannelReceive.disconnect
    Public MustOverride ReadOnly Property type As dataType Implements dChannelReceive.type

    ''' <summary>
    ''' Reads report running; assigning a value leaves running unchanged.
    ''' </summary>
    Public Property isConnected As Object Implements dChannelReceive.isConnected
        Get
            Return running
        End Get
        Set(value As Object)
        End Set
    End Property

    Public Property port As Integer Implements dChannelReceive.port
    Public Property accessList As New List(Of accessList) Implements dChannelReceive.accessList
    Public Property loggingEnabled As Boolean Implements dChannelReceive.loggingEnabled

    Public Sub addACL(acl As accessList) Implements dChannelReceive.addACL
        ' Duplicates are skipped according to the equality that accessList defines, so an equal
        ' entry added twice is stored once.
        If Not accessList.Contains(acl) Then accessList.Add(acl)
    End Sub

    Public Sub removeAcl(acl As accessList) Implements dChannelReceive.removeAcl
        accessList.Remove(acl)
    End Sub

    ''' <summary>
    ''' True when the access list is empty or one entry's ip/mask holds the address (a missing mask
    ''' means 255.255.255.255).
    ''' </summary>
    Public Function IsAllowed(address As IPAddress) As Boolean
        If accessList.Count = 0 Then Return True
        ' The caller's address is reduced to four IPv4 bytes so it can be compared octet by octet
        ' with each entry.
        Dim addr = address.MapToIPv4().GetAddressBytes()
        For Each acl In accessList
            Dim ip As IPAddress = Nothing
            Dim mask As IPAddress = Nothing
            ' An entry whose ip does not parse can never match and is passed over.
            If Not IPAddress.TryParse(acl.ip, ip) Then Continue For
            If String.IsNullOrEmpty(acl.mask) OrElse Not IPAddress.TryParse(acl.mask, mask) Then mask = IPAddress.Broadcast
            Dim ipb = ip.MapToIPv4().GetAddressBytes()
            Dim mb = mask.GetAddressBytes()
            Dim match As Boolean = True
            For i = 0 To 3
                If (addr(i) And mb(i)) <> (ipb(i) And mb(i)) Then match = False
            Next
            If match Then Return True
        Next
        Return False
    End Function

    Protected Sub OnData(data() As Byte, length As Integer)
        ' Handlers run on the calling thread, which is a per-client read thread for TCP and the
        ' connect thread for UDP.
        RaiseEvent dataReceived(data, length)
    End Sub
End Class

''' <summary>
''' Receives data on a TCP port: connect listens (and blocks until disconnect), each client that
''' the access list allows is read on its own thread, and every block read is raised.
''' </summary>
Public Class tcpDataReceive
    Inherits dataReceiveBase

    Private listener As TcpListener
    Private ReadOnly clients As New List(Of TcpClient)

    Public Sub New(port As Integer, id As String)
        MyBase.New(port, id)
    End Sub

    Public Overrides ReadOnly Property type As dataType
        Get
            Return dataType.tcp
        End Get
    End Property

    Public Overrides Sub connect()
        Try
            listener = New TcpListener(IPAddress.Any, port)
            listener.Start()
            running = True
            While running
                ' Blocks until a client arrives; listener.Stop in disconnect makes this throw, and
                ' the catch below ends the loop.
                Dim client = listener.AcceptTcpClient()
                ' Rejected senders are closed before they are tracked or read, so their data never
                ' reaches handlers.
                If Not IsAllowed(DirectCast(client.Client.RemoteEndPoint, IPEndPoint).Address) Then
                    client.Close()
                    Continue While
                End If
                ' The list is shared with the read threads and with disconnect, so every change
                ' takes this lock.
                SyncLock clients
                    clients.Add(client)
                End SyncLock
                ' A background thread does not keep the process alive after the foreground threads
                ' end.
                Dim t As New Thread(Sub() ReadClient(client)) With {.IsBackground = True}
                t.Start()
            End While
        Catch ex As SocketException
            ' the listener was stopped
        Catch ex As ObjectDisposedException
        End Try
        ' Reached after any exit from the loop, so isConnected turns False once listening has
        ' stopped.
        running = False
    End Sub

    Private Sub ReadClient(client As TcpClient)
        ' 8192 bytes, reused for every read of this client.
        Dim buffer(8191) As Byte
        Try
            Dim stream = client.GetStream()
            ' Read returns 0 once the remote side closes, which ends the loop.
            Dim count As Integer = stream.Read(buffer, 0, buffer.Length)
            While count > 0
                ' Example: a read of 300 bytes yields a fresh 300-element array, so handlers never
                ' see the reused buffer being overwritten.
                Dim data(count - 1) As Byte
                Array.Copy(buffer, data, count)
                OnData(data, count)
                count = stream.Read(buffer, 0, buffer.Length)
            End While
        Catch ex As Exception
        End Try
        ' disconnect may already have cleared the list; the client is then simply not found.
        SyncLock clients
            clients.Remove(client)
        End SyncLock
        client.Close()
    End Sub

    Public Overrides Sub disconnect()
        running = False
        If listener IsNot Nothing Then listener.Stop()
        SyncLock clients
            ' Closing each client makes its blocked Read fail, so every read thread reaches its
            ' cleanup.
            clients.ForEach(Sub(c) c.Close())
            clients.Clear()
        End SyncLock
    End Sub
End Class

''' <summary>
''' Receives datagrams on a UDP port: connect binds and blocks, raising each datagram that the
''' access list allows, until disconnect.
''' </summary>
Public Class udpDataReceive
    Inherits dataReceiveBase

    Private udp As UdpClient

    Public Sub New(port As Integer, id As String)
        MyBase.New(port, id)
    End Sub

    Public Overrides ReadOnly Property type As dataType
        Get
            Return dataType.udp
        End Get
    End Property

    Public Overrides Sub connect()
        Try
            udp = New UdpClient()
            ' ReuseAddress lets this socket share the port with other sockets that set it too.
            udp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            udp.Client.Bind(New IPEndPoint(IPAddress.Any, port))
            running = True
            While running
                Dim source As New IPEndPoint(IPAddress.Any, 0)
                ' Blocks until a datagram arrives and fills source with the sender; udp.Close in
                ' disconnect makes it throw and ends the loop.
                Dim data = udp.Receive(source)
                ' Datagrams from senders the list does not allow are dropped silently.
                If IsAllowed(source.Address) Then OnData(data, data.Length)
            End While
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
        running = False
    End Sub

    Public Overrides Sub disconnect()
        running = False
        If udp IsNot Nothing Then udp.Close()
    End Sub
End Class

''' <summary>
''' Receives data as a TCP client of address:port: ListenStart (or connect) connects and raises
''' every block read; a lost connection is tried again every 15 s until disconnect.
''' </summary>
Public Class tcpDataClientReceive
    Inherits dataReceiveBase

    Public address As String
    Private connection As TCPConnection

    Public Sub New(address As String, port As Integer, id As String)
        MyBase.New(port, id)
        Me.address = address
    End Sub

    Public Overrides ReadOnly Property type As dataType
        Get
            Return dataType.tcp
        End Get
    End Property

    Public Sub ListenStart()
        connect()
    End Sub

    Public Overrides Sub connect()
        ' Set before connecting so Reconnect, which checks running, will retry a failed attempt.
        running = True
        connection = New TCPConnection(address, port)
        ' The handler re-encodes the string as UTF-8 and passes that byte count, not the count
        ' argument.
        AddHandler connection.DataReceived, Sub(sender As TCPConnection, data As String, count As Long)
                                                Dim bytes = Text.Encoding.UTF8.GetBytes(data)
                                                OnData(bytes, bytes.Length)
                                            End Sub
        ' A disconnect and a socket error both lead to the same delayed retry.
        AddHandler connection.Disconnected, AddressOf Reconnect
        AddHandler connection.SockError, Sub(message As String, sender As TCPConnection) Reconnect(sender)
        connection.Connect()
    End Sub

    Private Async Sub Reconnect(sender As TCPConnection)
        ' Each connect replaces connection, so events from an older connection are ignored here.
        If sender IsNot connection Then Return
        ' Awaiting frees the raising thread for the 15000 ms wait instead of blocking it.
        Await Task.Delay(15000)
        ' Checked again after the wait, since disconnect or a newer connect may have happened
        ' meanwhile.
        If running AndAlso sender Is connection Then connect()
    End Sub

    Public Overrides Sub disconnect()
        ' Cleared before disposing so that any Reconnect still waiting will not connect again.
        running = False
        If connection IsNot Nothing Then connection.Dispose()
    End Sub
End Class

''' <summary>
''' Commands queued to run after a delay; DumpScheduledTasks drops every one not yet run.
''' </summary>
Public Class Scheduler
    ''' <summary>
    ''' One token per action still waiting; entries are removed when their delay ends or is
    ''' cancelled.
    ''' </summary>
    Private tasks As New List(Of CancellationTokenSource)

    Public Sub Schedule(action As Action, delayMs As Integer)
        Dim cts As New CancellationTokenSource
        SyncLock tasks
            tasks.Add(cts)
        End SyncLock
        ' The continuation runs whether the delay completes or is cancelled, removes its own token
        ' either way, and uses IsCanceled to decide whether to act.
        Task.Delay(delayMs, cts.Token).ContinueWith(Sub(t)
                                                        SyncLock tasks
                                                            tasks.Remove(cts)
                                                        End SyncLock
                                                        ' The action runs on a thread-pool thread, not on
                                                        ' the thread that called Schedule.
                                                        If Not t.IsCanceled Then action()
                                                    End Sub)
    End Sub

    Public Sub DumpScheduledTasks()
        SyncLock tasks
            ' Cancelling marks each pending delay as cancelled, so its continuation skips the
            ' action; clearing here makes its later Remove find nothing.
            tasks.ForEach(Sub(c) c.Cancel())
            tasks.Clear()
        End SyncLock
    End Sub
End Class
