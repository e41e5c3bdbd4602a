Imports System.IO
Imports System.Net
Imports System.Net.WebSockets
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' One page of headless Chromium (Debian's chromium) driven over its DevTools protocol, with a
''' session cookie for the service's web server at baseUrl.
''' </summary>
Friend Class BrowserPage
    Implements IDisposable
    Private ReadOnly chromium As Process
    Private ReadOnly profile As String = Path.Combine(Path.GetTempPath(), "cs-chromium-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly socket As New ClientWebSocket()
    Private ReadOnly baseUrl As String
    ''' <summary>
    ''' Id of the last command sent; Command raises it by one and then waits for the reply that
    ''' carries the same id.
    ''' </summary>
    Private lastId As Integer

    ''' <summary>
    ''' Starts chromium with remote debugging on a free port and polls its /json/list endpoint for
    ''' up to 30 s until a page target appears. It then connects the WebSocket to that page's
    ''' debugger URL and sets the JSESSIONID cookie for baseUrl, so that every later Open is made as
    ''' that session.
    ''' </summary>
    Public Sub New(baseUrl As String, sessionId As String)
        Me.baseUrl = baseUrl
        Dim debugPort = FreePort()
        chromium = Process.Start(New ProcessStartInfo("chromium", "--headless --no-sandbox --disable-gpu --disable-quic --no-first-run --disable-background-networking " &
            "--disable-component-update --disable-sync --remote-debugging-port=" & debugPort & " --user-data-dir=" & profile & " about:blank") With {.UseShellExecute = False})
        Dim target As String = Nothing
        Dim answered = WaitFor(Function()
                                   Try
                                       Using client As New WebClient()
                                           ' First throws while chromium is still starting or
                                           ' lists no page yet, and the Catch turns that into
                                           ' another poll.
                                           target = JArray.Parse(client.DownloadString("http://127.0.0.1:" & debugPort & "/json/list")).Children().First(Function(t) t("type").ToString = "page")("webSocketDebuggerUrl").ToString
                                       End Using
                                       Return True
                                   Catch ex As Exception
                                       Return False
                                   End Try
                               End Function, 30000)
        ' If chromium never answers, the browser and its profile are released here, because a
        ' constructor that fails leaves no object for the caller to dispose.
        If Not answered Then Dispose()
        Assert.True(answered, "chromium answers on its debugging port")
        socket.ConnectAsync(New Uri(target), CancellationToken.None).Wait()
        Command("Network.setCookie", New JObject From {{"name", "JSESSIONID"}, {"value", sessionId}, {"url", baseUrl}})
    End Sub

    ''' <summary>Sends one protocol command and gives its result.</summary>
    Public Function Command(method As String, Optional params As JObject = Nothing) As JObject
        ' Protocol events arrive on the same socket, so the outer loop reads whole messages and
        ' drops each one until the reply with this id comes. Only one command can be waiting at a
        ' time.
        lastId += 1
        Dim message = Encoding.UTF8.GetBytes(New JObject From {{"id", lastId}, {"method", method}, {"params", If(params, New JObject)}}.ToString)
        socket.SendAsync(New ArraySegment(Of Byte)(message), WebSocketMessageType.Text, True, CancellationToken.None).Wait()
        ' Each receive takes up to 64 KiB, and a longer message is built up in the MemoryStream
        ' over several frames until EndOfMessage.
        Dim buffer(65535) As Byte
        Do
            Using text As New MemoryStream()
                Dim part As WebSocketReceiveResult
                Do
                    part = socket.ReceiveAsync(New ArraySegment(Of Byte)(buffer), CancellationToken.None).Result
                    text.Write(buffer, 0, part.Count)
                Loop Until part.EndOfMessage
                Dim answer = JObject.Parse(Encoding.UTF8.GetString(text.ToArray()))
                ' Events carry no id and are skipped; a reply without a result object gives
                ' Nothing.
                If answer("id") IsNot Nothing AndAlso CInt(answer("id")) = lastId Then Return CType(answer("result"), JObject)
            End Using
        Loop
    End Function

    Public Sub Open(pathAndQuery As String)
        ' pathAndQuery is appended to baseUrl with no separator added.
        Command("Page.navigate", New JObject From {{"url", baseUrl & pathAndQuery}})
    End Sub

    ''' <summary>The value of a JavaScript expression in the page as text; Nothing when it throws.</summary>
    Public Function Eval(expression As String) As String
        ' returnByValue makes chromium put the value itself in the reply rather than a handle to
        ' it; an undefined value has no value field and also gives Nothing.
        Dim value = Command("Runtime.evaluate", New JObject From {{"expression", expression}, {"returnByValue", True}})("result")("value")
        Return If(value Is Nothing, Nothing, value.ToString)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        socket.Dispose()
        ' Kill comes before WaitForExit so that the profile is no longer in use when it is
        ' deleted; an IOException from a still-locked profile is ignored.
        chromium.Kill()
        chromium.WaitForExit(5000)
        Try
            Directory.Delete(profile, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
