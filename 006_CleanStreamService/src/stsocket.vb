Imports WebSocketSharp
Imports WebSocketSharp.Server
Public Class stsocket
    Inherits WebSocketBehavior
    Public stws As WebSocket
    Public stereoToolPort As Integer = 0
    Public isConnected As Boolean = False
    Public stConnected As Boolean = False
    Public Sub New()
    End Sub
    Protected Overrides Sub OnOpen()
        Me.isConnected = True
        ' The target port comes from the "port" query value of the browser's connection; a
        ' non-numeric value makes CInt throw.
        stereoToolPort = CInt(Context.QueryString("port"))
        ConnectToStereoToolWS()
    End Sub
    Public Sub ConnectToStereoToolWS()

        stws = New WebSocket("ws://127.0.0.1:" & stereoToolPort)
        AddHandler stws.OnOpen, AddressOf stws_OnOpen
        AddHandler stws.OnClose, AddressOf stws_OnClose
        AddHandler stws.OnError, AddressOf stws_OnError
        AddHandler stws.OnMessage, AddressOf stws_OnMessage
        ' websocket-sharp's Connect is synchronous, so OnOpen waits here until the upstream
        ' connection opens or fails.
        stws.Connect()
    End Sub

    Protected Overrides Sub OnMessage(e As MessageEventArgs)
        ' Browser messages sent before the upstream socket opens are dropped. Send failures are
        ' swallowed, so one bad frame does not end the session.
        Try
            ' Text stays text and binary stays binary, as the page and Stereo Tool sent it.
            If stConnected = True Then If e.IsText Then stws.Send(e.Data) Else stws.Send(e.RawData)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Losing the Stereo Tool side closes the browser side as well.
    ''' </summary>
    Private Sub stws_OnClose(obj As Object, e As CloseEventArgs)
        stConnected = False
        Context.WebSocket.Close()
    End Sub

    Private Sub stws_OnError(obj As Object, e As ErrorEventArgs)
        stConnected = False
        Context.WebSocket.Close()

    End Sub

    ''' <summary>
    ''' Upstream messages are forwarded only while the browser session is still open.
    ''' </summary>
    Private Sub stws_OnMessage(sender As Object, e As MessageEventArgs)
        If isConnected = True Then
            If e.IsText Then Send(e.Data) Else Send(e.RawData)
        End If

    End Sub

    Private Sub stws_OnOpen(obj As Object, e As EventArgs)
        stConnected = True

    End Sub
    ''' <summary>
    ''' Closing the browser side also closes the upstream socket, mirroring stws_OnClose.
    ''' </summary>
    Protected Overrides Sub OnClose(e As CloseEventArgs)
        isConnected = False
        stws.Close()
    End Sub
    Protected Overrides Sub OnError(e As ErrorEventArgs)
        isConnected = False
        stws.Close()
    End Sub
End Class
