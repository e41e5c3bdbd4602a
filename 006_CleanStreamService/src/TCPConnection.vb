Imports System.Net.Sockets
Imports System.Text

''' <summary>
''' A TCP client connection to address:port. Connect returns at once; Connected follows when the
''' connection is up, then DataReceived for every block read (as UTF-8 text), Disconnected when the
''' peer or Disconnect closes it, and SockError when connecting, reading or sending fails.
''' </summary>
Public Class TCPConnection
    Implements IDisposable

    Public address As String
    Public port As Integer
    Private client As TcpClient
    Private stream As NetworkStream
    Private ReadOnly buffer(8191) As Byte
    Private ReadOnly sendLock As New Object
    ' 1 once Disconnected or SockError has been raised for the current connection.
    Private endedFlag As Integer

    Public Event Connected(ByVal sender As TCPConnection)
    Public Event Disconnected(ByVal sender As TCPConnection)
    Public Event SockError(ByVal message As String, ByVal sender As TCPConnection)
    Public Event DataReceived(ByVal sender As TCPConnection, ByVal Data As String, ByVal BytesReceived As Long)

    Public Sub New(ByVal address As String, ByVal port As Integer)
        Me.address = address
        Me.port = port
    End Sub

    Public ReadOnly Property IsConnected As Boolean
        Get
            Dim c = client
            Return c IsNot Nothing AndAlso c.Client IsNot Nothing AndAlso c.Connected
        End Get
    End Property

    ''' <summary>
    ''' A connection still open from an earlier Connect is closed first, without events.
    ''' </summary>
    Public Sub Connect()
        Dim c As New TcpClient()
        Dim old = client
        client = c
        If old IsNot Nothing Then old.Close()
        endedFlag = 0
        Try
            c.BeginConnect(address, port, AddressOf ConnectDone, c)
        Catch ex As Exception
            Ended(c, ex.Message)
        End Try
    End Sub

    Private Sub ConnectDone(ByVal ar As IAsyncResult)
        Dim c As TcpClient = DirectCast(ar.AsyncState, TcpClient)
        Try
            c.EndConnect(ar)
            If client IsNot c Then
                c.Close()
                Return
            End If
            stream = c.GetStream()
        Catch ex As Exception
            Ended(c, ex.Message)
            Return
        End Try
        RaiseEvent Connected(Me)
        BeginRead(c)
    End Sub

    Private Sub BeginRead(ByVal c As TcpClient)
        Try
            c.GetStream().BeginRead(buffer, 0, buffer.Length, AddressOf ReadDone, c)
        Catch ex As Exception
            Ended(c, ex.Message)
        End Try
    End Sub

    Private Sub ReadDone(ByVal ar As IAsyncResult)
        Dim c As TcpClient = DirectCast(ar.AsyncState, TcpClient)
        Dim count As Integer
        Try
            count = c.GetStream().EndRead(ar)
        Catch ex As Exception
            Ended(c, ex.Message)
            Return
        End Try
        If count = 0 Then
            Ended(c, "")
            Return
        End If
        RaiseEvent DataReceived(Me, Encoding.UTF8.GetString(buffer, 0, count), count)
        BeginRead(c)
    End Sub

    ''' <summary>
    ''' Only the first end of the current connection is raised: after Disconnect or Dispose, the
    ''' failing read that follows raises nothing.
    ''' </summary>
    Private Sub Ended(ByVal c As TcpClient, ByVal message As String)
        If c Is Nothing OrElse client IsNot c OrElse Threading.Interlocked.Exchange(endedFlag, 1) = 1 Then Return
        c.Close()
        If message = "" Then
            RaiseEvent Disconnected(Me)
        Else
            RaiseEvent SockError(message, Me)
        End If
    End Sub

    Public Sub SendData(ByVal data As Byte())
        Try
            SyncLock sendLock
                stream.Write(data, 0, data.Length)
            End SyncLock
        Catch ex As Exception
            Ended(client, ex.Message)
        End Try
    End Sub

    Public Sub SendData(ByVal data As String)
        SendData(Encoding.UTF8.GetBytes(data))
    End Sub

    Public Sub Disconnect()
        Dim c = client
        If c Is Nothing Then Return
        If Threading.Interlocked.Exchange(endedFlag, 1) = 0 Then
            c.Close()
            RaiseEvent Disconnected(Me)
        End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim c = client
        client = Nothing
        endedFlag = 1
        If c IsNot Nothing Then c.Close()
    End Sub
End Class
