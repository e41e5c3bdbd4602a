Option Compare Text

Imports System.IO
Imports System.Diagnostics
Imports WebSocketSharp
Imports WebSocketSharp.Server
Imports WebSocketSharp.Net

Partial Public Class Http

    Private _lastCpuTime As TimeSpan = TimeSpan.Zero
    Private _lastCpuSampleUtc As DateTime = DateTime.MinValue

    ''' <summary>
    ''' GET: /api/* goes to ProcessApiGet; /add adds a unit for a logged-in user when the licence
    ''' allows one more; anything else is a file of the www folder beside the program (or of the
    ''' ccsWebserverResources assembly), "/" being index.html.
    ''' </summary>
    Public Sub ProcessGet(ByVal sender As Object, ByVal e As HttpRequestEventArgs)
        Dim req As HttpListenerRequest = e.Request
        Dim res As HttpListenerResponse = e.Response
        Try
            Dim path As String = req.Url.AbsolutePath
            If path.StartsWith("/api/") Then
                ProcessApiGet(req, res)
                Exit Sub
            End If

            If path = "/add" Then
                Dim ccextend As ExtendedCookie = GetExtendedCookie(req)
                If Not ccextend.isLoggedin Then
                    SendText(res, HttpStatusCode.Unauthorized, "Not logged in")
                ElseIf sortingoptions.GetNextID(EncoderUnit) = -1 Then
                    SendText(res, HttpStatusCode.BadRequest, "Licence count exceeded")
                Else
                    RaiseEvent AddNewPlayer()
                    SendText(res, HttpStatusCode.OK, buildJsonArray_settings(ccextend), "application/json")
                End If
                Exit Sub
            End If

            If path = "/" Then path = "/index.html"
            Dim contents As Byte() = Nothing
            If Not e.TryReadFile(path, contents) Then
                Dim resource As Stream = GetEmbeddedResource(path.Replace("/", "."))
                If resource IsNot Nothing Then
                    Using ms As New MemoryStream
                        resource.CopyTo(ms)
                        contents = ms.ToArray()
                    End Using
                End If
            End If
            If contents Is Nothing Then
                SendText(res, HttpStatusCode.NotFound, "Not Found")
            Else
                res.ContentType = System.Web.MimeMapping.GetMimeMapping(path)
                res.StatusCode = HttpStatusCode.OK
                res.ContentLength64 = contents.Length
                res.Close(contents, True)
            End If
        Catch ex As Exception
            logger.Error("HTTP GET " & req.RawUrl & " - " & ex.GetBaseException().Message)
            Try
                SendText(res, HttpStatusCode.InternalServerError, "Internal Server Error")
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' POST: /api/* goes to ProcessApiPost; other paths are not known here.
    ''' </summary>
    Public Sub ProcessPost(ByVal sender As Object, ByVal e As HttpRequestEventArgs)
        Dim req As HttpListenerRequest = e.Request
        Dim res As HttpListenerResponse = e.Response
        Try
            If req.Url.AbsolutePath.StartsWith("/api/") Then
                ProcessApiPost(req, res)
            Else
                SendText(res, HttpStatusCode.NotFound, "Not Found")
            End If
        Catch ex As Exception
            logger.Error("HTTP POST " & req.RawUrl & " - " & ex.GetBaseException().Message)
            Try
                SendText(res, HttpStatusCode.InternalServerError, "Internal Server Error")
            Catch
            End Try
        End Try
    End Sub

    Private Sub SendText(ByVal res As HttpListenerResponse, ByVal status As HttpStatusCode, ByVal text As String, Optional ByVal contentType As String = "text/plain; charset=utf-8")
        Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(If(text, ""))
        res.StatusCode = status
        res.ContentType = contentType
        res.ContentLength64 = buffer.Length
        res.Close(buffer, True)
    End Sub

    ''' <summary>
    ''' The session of the request: the JSESSIONID cookie looked up in the "cookies" collection
    ''' and its user in "users".
    ''' </summary>
    Private Function GetExtendedCookie(ByVal req As HttpListenerRequest) As ExtendedCookie
        Dim ccextend As New ExtendedCookie With {.cookie = req.Cookies, .remoteEndPoint = req.RemoteEndPoint.ToString}
        If req.Cookies("JSESSIONID") IsNot Nothing AndAlso db IsNot Nothing Then
            ccextend.sessionid = req.Cookies("JSESSIONID").Value
            ccextend.user = getUserFromSessionID(db, ccextend)
            If ccextend.user IsNot Nothing Then
                ccextend.isLoggedin = True
                ccextend.isAdmin = ccextend.user.isAdmin
            End If
        End If
        Return ccextend
    End Function

    Public Function checkIsLoggedInandAdmin(ByVal ccextend As ExtendedCookie) As Boolean
        Return ccextend IsNot Nothing AndAlso ccextend.isLoggedin AndAlso ccextend.isAdmin
    End Function

    ''' <summary>
    ''' A Set-Cookie header line (with its CRLF) for the whole site; an expiry in the past, as
    ''' sendNoAuthCookies gives, removes the cookie.
    ''' </summary>
    Public Function SetCookie(ByVal name As String, ByVal value As String, ByVal expires As Date) As String
        Return "Set-Cookie: " & name & "=" & value & "; Expires=" & expires.ToUniversalTime().ToString("R", System.Globalization.CultureInfo.InvariantCulture) & "; Path=/; HttpOnly" & vbCrLf
    End Function

    ''' <summary>
    ''' Runs on cpuTimer: the service's share of the CPU since the last tick, and its working set
    ''' in MB, for the meter messages.
    ''' </summary>
    Public Sub GetCpuUsage(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            Using p As Process = Process.GetCurrentProcess()
                Dim nowUtc As DateTime = DateTime.UtcNow
                Dim cpu As TimeSpan = p.TotalProcessorTime
                If _lastCpuSampleUtc <> DateTime.MinValue Then
                    Dim wall As Double = (nowUtc - _lastCpuSampleUtc).TotalMilliseconds * Environment.ProcessorCount
                    If wall > 0 Then
                        CachedCpuUsage = Math.Min(100, Math.Max(0, (cpu - _lastCpuTime).TotalMilliseconds / wall * 100))
                    End If
                End If
                _lastCpuTime = cpu
                _lastCpuSampleUtc = nowUtc
                CachedRamUsage = p.WorkingSet64 / 1048576.0
            End Using
        Catch ex As Exception
            logger.Debug("GetCpuUsage - " & ex.Message)
        End Try
    End Sub

    Private Function GetSocketSessions() As List(Of cssocket)
        Dim sessions As New List(Of cssocket)
        Dim host As WebSocketServiceHost = Nothing
        If httpsv IsNot Nothing AndAlso httpsv.WebSocketServices.TryGetServiceHost("/", host) Then
            For Each session As IWebSocketSession In host.Sessions.Sessions
                Dim socket As cssocket = TryCast(session, cssocket)
                If socket IsNot Nothing AndAlso session.State = WebSocketState.Open Then sessions.Add(socket)
            Next
        End If
        Return sessions
    End Function

    Private Sub SendToSessions(ByVal message As String, ByVal sessions As List(Of cssocket))
        Dim host As WebSocketServiceHost = Nothing
        If httpsv Is Nothing OrElse Not httpsv.WebSocketServices.TryGetServiceHost("/", host) Then Exit Sub
        For Each socket As cssocket In sessions
            Try
                host.Sessions.SendTo(message, socket.ID)
            Catch ex As Exception
                logger.Debug("Websocket send - " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' To every open web page.
    ''' </summary>
    Public Sub BroadcastMessage(ByVal message As String)
        SendToSessions(message, GetSocketSessions())
    End Sub

    ''' <summary>
    ''' To the pages that asked for Axia messages (axiamsgon).
    ''' </summary>
    Public Sub BroadcastAxiaMessage(ByVal message As String)
        SendToSessions(message, GetSocketSessions().FindAll(Function(x) x.SendAxiaMessage))
    End Sub

    ''' <summary>
    ''' To the pages that asked for debug messages (debugmsgon).
    ''' </summary>
    Public Sub BroadcastDebugMessage(ByVal message As String)
        SendToSessions(message, GetSocketSessions().FindAll(Function(x) x.SendDebugMessage))
    End Sub

    Public Sub DisconnectWebSockets()
        If httpsv Is Nothing Then Exit Sub
        For Each host As WebSocketServiceHost In httpsv.WebSocketServices.Hosts
            For Each id As String In host.Sessions.IDs.ToList()
                Try
                    host.Sessions.CloseSession(id)
                Catch ex As Exception
                    logger.Debug("Websocket close - " & ex.Message)
                End Try
            Next
        Next
    End Sub

    Public Sub [Stop]()
        If cpuTimer IsNot Nothing Then
            cpuTimer.Stop()
            cpuTimer.Dispose()
        End If
        If httpsv IsNot Nothing AndAlso httpsv.IsListening Then
            httpsv.Stop()
        End If
    End Sub

End Class
