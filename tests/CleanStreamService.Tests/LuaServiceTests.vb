Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports CleanStreamService
Imports Xunit

''' <summary>
''' Issue 14: the Lua engine in the running service - receivers from Settings.xml, scripts kept in
''' the database, start-up and stop scripts, and the engine's events.
''' </summary>
Public Class LuaServiceTests
    Implements IDisposable

    ''' <summary>
    ''' Not ReadOnly: some tests stop the service and put a fresh, unstarted TestService here, so
    ''' Dispose acts on whichever instance is current and not on one that is already stopped.
    ''' </summary>
    Private svc As New TestService()
    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so each test gets its own folder for
    ''' playlists and watched files, and Dispose removes it.
    ''' </summary>
    Private ReadOnly temp As String = Path.Combine(Path.GetTempPath(), "cs-lua-" & Guid.NewGuid.ToString("N"))
    ''' <summary>
    ''' Found once per test by binding loopback port 0 and letting go. Start gives it to receiver id
    ''' 5, which the scripts and SendUdp calls below rely on.
    ''' </summary>
    Private ReadOnly udpPort As Integer = FreeUdpPort()
    ''' <summary>
    ''' Filled by Start and read afterwards for webPort. It stays Nothing until Start runs, so Post
    ''' and the port lookups need Start to have run first.
    ''' </summary>
    Private doc As XmlDocument

    Public Sub New()
        Directory.CreateDirectory(temp)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' A NullReferenceException from stopping the current instance is swallowed so that the
            ' database and folder cleanup below still run.
            svc.StopService()
        Catch ex As NullReferenceException
        End Try
        ' The scripts kept by a test are not left to the next service.
        Using db As New LiteDB.LiteDatabase("Filename=" & Path.Combine(BaseDir, "cleanstreamserver.db") & ";Connection=shared")
            db.DropCollection("luascripts")
        End Using
        ' The True argument deletes recursively, so segment files, playlists and the watched
        ' np.txt go with the folder.
        Directory.Delete(temp, True)
    End Sub

    ''' <summary>Settings.xml with a UDP receiver (id 5, logging on) on udpPort and the given receivers.</summary>
    Private Sub Start(Optional receivers As Action(Of XmlNode) = Nothing, Optional delay As Integer = 0)
        ' UDPReceivers is overwritten before the receivers callback runs, so every test has
        ' receiver 5 with logging on. The callback can still change or add other sections.
        doc = WriteSettings(Sub(d)
                                Dim g = d.SelectSingleNode("/configuration/globalSettings")
                                g.SelectSingleNode("UDPReceivers").InnerXml = "<UDPReceiver><Name>np</Name><Id>5</Id><Port>" & udpPort & "</Port><Enabled>True</Enabled><LoggingEnabled>True</LoggingEnabled></UDPReceiver>"
                                ' With delay:=2 the onstart test expects its datagram no sooner
                                ' than about 1.5 s after StartService returns.
                                g.SelectSingleNode("luaEngineStartUpDelay").InnerText = delay.ToString
                                If receivers IsNot Nothing Then receivers(g)
                            End Sub)
        ' The service reads Settings.xml as it starts, so the file has to be written before this
        ' call.
        svc.StartService()
    End Sub

    ''' <summary>
    ''' Name and FunctionName are both the given name, so the Lua code has to define a function
    ''' called exactly that, for example nowplaying. Receiver -1 is the default for scripts not
    ''' bound to a receiver, such as onstart and onstop. DataReceivedUtf8 functions take (ev, id,
    ''' text, src), while the timer script below uses the other callback with only (id).
    ''' </summary>
    Private Function Script(name As String, code As String, Optional receiver As Integer = -1, Optional callback As LuaEngine.AvailableCallbacks = LuaEngine.AvailableCallbacks.DataReceivedUtf8) As LuaEngine.ScriptState
        Return New LuaEngine.ScriptState With {.Name = name, .FunctionName = name, .Script = code, .DataReceiverId = receiver, .Callback = callback}
    End Function

    ''' <summary>
    ''' Writes a file from another process, as a playout system would: Mono checks file sharing
    ''' between the handles of one process, so a write from here could clash with the watcher's read.
    ''' </summary>
    Private Shared Sub WriteFromShell(path As String, text As String)
        ' The text is printf's format inside single quotes, so no newline is added. The file holds
        ' exactly "watched", which the watcher scripts then see.
        Using p = Process.Start(New ProcessStartInfo("sh", "-c ""printf '" & text & "' > '" & path & "'""") With {.UseShellExecute = False})
            ' Waiting for the shell to end makes sure the file is written before a test starts
            ' waiting on the watcher's script.
            p.WaitForExit()
        End Using
    End Sub

    Private Shared Sub SendUdp(port As Integer, text As String)
        Using udp As New UdpClient()
            Dim data = Encoding.UTF8.GetBytes(text)
            udp.Send(data, data.Length, New IPEndPoint(IPAddress.Loopback, port))
        End Using
    End Sub

    Private Function Post(path As String, body As String, sid As String) As String
        ' Returns only the response body, for example "Saved" or "OK", on the web port taken from
        ' the settings Start wrote.
        Return SendHttp(CInt(Setting(doc, "webPort")), "POST", path, body, sid).Body
    End Function

    ' Job 1: a script bound to the UDP receiver of Settings.xml sets the packager's title from a
    ' datagram; the title shows in the unit's playlist, and the datagram in the receiver's log.
    <Fact>
    Public Sub UdpDatagramRunsScriptThatSetsThePlaylistTitle()
        Start()
        Dim rtpPort = FreeUdpPort()
        ' One unit with packager Id 1001 writing to temp. Single() also checks that exactly one
        ' unit loaded.
        Dim unit = LoadUnits(svc, "<EncoderUnit><FriendlyName>Studio</FriendlyName><AudioInputMode>RTP</AudioInputMode>" &
            "<AudioInput><Type>RTP</Type><BindAddress>127.0.0.1</BindAddress><MulticastAddress></MulticastAddress><MulticastPort>" & rtpPort & "</MulticastPort></AudioInput>" &
            "<Settings><PlayerID>1</PlayerID></Settings><hlsPackageManager><Name>Studio</Name><Id>1001</Id><MediaSegmentDuration>1</MediaSegmentDuration>" &
            "<Encoders><Encoder><CodecProfile>MP3</CodecProfile><Bitrate>128000</Bitrate></Encoder></Encoders>" &
            "<Outputs><Output><Type>FILE</Type><Directory>" & temp & "</Directory><Enabled>True</Enabled><FriendlyName>folder</FriendlyName></Output></Outputs></hlsPackageManager></EncoderUnit>").Single()
        ' Bound to receiver 5. SetMetadata picks the packager by its Id 1001, not by its name.
        svc.luaEngine.AddScript(Script("nowplaying", "function nowplaying(ev, id, text, src) SetMetadata(1001, 'TITLE', text) end", 5))
        ' The playlist file is named after the single encoder's Name, inside the FILE output
        ' folder.
        Dim playlist = Path.Combine(temp, unit.HLSPackageManager.Encoders.Single().Name & ".m3u8")
        ' The tone keeps the packager making segments, so the playlist is rewritten and picks up
        ' the new title while the assertion waits.
        Using tone As New RtpSender(rtpPort, 0.3F, 0.3F)
            SendUdp(udpPort, "Artist - Song")
            Assert.True(WaitFor(Function()
                                    Try
                                        ' In an HLS playlist the title follows the comma of an
                                        ' #EXTINF line, hence the leading comma. IOException is
                                        ' caught because the file may be mid-rewrite while it is
                                        ' read.
                                        Return File.Exists(playlist) AndAlso File.ReadAllText(playlist).Contains(",Artist - Song")
                                    Catch ex As IOException
                                        Return False
                                    End Try
                                End Function, 20000), "the title shows in the playlist")
        End Using
        ' Each receiver with LoggingEnabled writes its own log under logs/lua, named by its Id.
        Dim rxlog = Path.Combine(BaseDir, "logs", "lua", "receiver_5.log")
        Assert.True(WaitFor(Function() File.Exists(rxlog) AndAlso File.ReadAllText(rxlog).Contains("Artist - Song")), "the receiver's log")
    End Sub

    ' Job 2: a TCP server receiver, a TCP client receiver (init message to a server here), a file
    ' watcher and an event timer from Settings.xml, and the web server, each run their script.
    <Fact>
    Public Sub TcpServerTcpClientWatcherAndTimerRunTheirScripts()
        ' Port 0 lets the OS choose a port. This listener is the remote end the TCP client
        ' receiver (id 7) connects to.
        Dim server As New TcpListener(IPAddress.Loopback, 0)
        server.Start()
        Dim tcpPort = FreePort()
        Start(Sub(g)
                  g.SelectSingleNode("TCPReceivers").InnerXml = "<TCPReceiver><Name>tcps</Name><Id>6</Id><Port>" & tcpPort & "</Port><Enabled>True</Enabled></TCPReceiver>"
                  ' InitMsg holds a literal backslash-r backslash-n. The test below expects the
                  ' bytes CR LF on the wire.
                  g.SelectSingleNode("TCPClientReceivers").InnerXml = "<TCPClientReceiver><Name>tcpc</Name><Id>7</Id><Address>127.0.0.1</Address><Port>" & CType(server.LocalEndpoint, IPEndPoint).Port &
                      "</Port><InitMsg>HELLO\r\n</InitMsg><Enabled>True</Enabled></TCPClientReceiver>"
                  g.SelectSingleNode("Watchers").InnerXml = "<Watcher><Name>files</Name><Id>8</Id><Path>" & temp & "</Path><Filter>*.txt</Filter><Enabled>True</Enabled></Watcher>"
                  g.SelectSingleNode("EventTimers").InnerXml = "<EventTimer><Name>tick</Name><Id>9</Id><Time>00:00:01</Time><Enabled>True</Enabled></EventTimer>"
              End Sub)
        ' A standalone packager, registered with the engine so that SetMetadata(4242, ...) in the
        ' scripts can reach it.
        Dim packager As New RTMP.RTMPPackager("titles") With {.Id = 4242}
        svc.luaEngine.AddPackager(packager)
        For Each rx In {6, 7, 8}
            ' Each script writes "id:text", for example "6:server", so the title shows which
            ' receiver ran.
            svc.luaEngine.AddScript(Script("on" & rx, "function on" & rx & "(ev, id, text, src) SetMetadata(4242, 'TITLE', id .. ':' .. text) end", rx))
        Next
        ' The global ticked flag lets only the first tick set the title. Otherwise the timer would
        ' write "tick:9" again every second and overwrite the titles the later checks wait for.
        svc.luaEngine.AddScript(Script("ontick", "function ontick(id) if not ticked then ticked = true SetMetadata(4242, 'TITLE', 'tick:' .. id) end end", 9, LuaEngine.AvailableCallbacks.AxiaDataReceived))
        Try
            Assert.True(WaitFor(Function() packager.GetMetadata("TITLE") = "tick:9"), "the event timer")

            Using client As New TcpClient()
                client.Connect(IPAddress.Loopback, tcpPort)
                ' Six bytes, the exact length of "server".
                client.GetStream().Write(Encoding.UTF8.GetBytes("server"), 0, 6)
                Assert.True(WaitFor(Function() packager.GetMetadata("TITLE") = "6:server"), "the TCP server receiver")
            End Using

            Dim accept = server.AcceptTcpClientAsync()
            Assert.True(accept.Wait(10000), "the TCP client receiver connects")
            Using connection = accept.Result
                ' Seven bytes, the length of HELLO plus CR LF. The ReadTimeout makes a missing
                ' init message fail the test rather than hang it.
                Dim init(6) As Byte
                connection.GetStream().ReadTimeout = 5000
                Dim got = connection.GetStream().Read(init, 0, init.Length)
                Assert.Equal("HELLO" & vbCrLf, Encoding.ASCII.GetString(init, 0, got))
                connection.GetStream().Write(Encoding.UTF8.GetBytes("client"), 0, 6)
                Assert.True(WaitFor(Function() packager.GetMetadata("TITLE") = "7:client"), "the TCP client receiver")
            End Using

            ' np.txt matches the *.txt filter of watcher 8.
            WriteFromShell(Path.Combine(temp, "np.txt"), "watched")
            Assert.True(WaitFor(Function() packager.GetMetadata("TITLE") = "8:watched"), "the file watcher")

            ' The web server is a receiver too: a POST to /lua.
            svc.luaEngine.AddScript(Script("onhttp", "function onhttp(ev, id, text, src) SetMetadata(4242, 'TITLE', 'http:' .. text) end", svc.http.Id))
            ' Without a session the POST is refused with 401, and it must not reach the script.
            Assert.Equal(401, SendHttp(CInt(Setting(doc, "webPort")), "POST", "/lua", "posted").Status)
            Assert.Equal("OK", SendHttp(CInt(Setting(doc, "webPort")), "POST", "/lua", "posted", AdminSession(svc)).Body)
            Assert.True(WaitFor(Function() packager.GetMetadata("TITLE") = "http:posted"), "the web server receiver")
        Finally
            ' Stopped in Finally so that the port is released even when an assertion fails.
            server.Stop()
        End Try
    End Sub

    ' Issue 22 job 3: receivers whose connect failed show IsConnected False in /settings; one write
    ' of a watched file runs its script once.
    <Fact>
    Public Sub FailedConnectsShowAsNotConnectedAndOneWriteRunsOnce()
        ' Nothing listens on this port, so the TCP client receiver and the other two connecting
        ' receivers below all fail to connect.
        Dim closed = FreePort()
        Start(Sub(g)
                  g.SelectSingleNode("TCPClientReceivers").InnerXml = "<TCPClientReceiver><Name>tcpc</Name><Id>7</Id><Address>127.0.0.1</Address><Port>" & closed & "</Port><Enabled>True</Enabled></TCPClientReceiver>"
                  g.SelectSingleNode("AxiaReceivers").InnerXml = "<AxiaReceiver><Name>axia</Name><Id>10</Id><IpAddress>127.0.0.1</IpAddress><Port>" & closed & "</Port></AxiaReceiver>"
                  g.SelectSingleNode("ZettaReceivers").InnerXml = "<ZettaReceiver><Name>zetta</Name><Id>11</Id><Address>127.0.0.1</Address><Port>" & closed & "</Port><Enabled>True</Enabled></ZettaReceiver>"
                  g.SelectSingleNode("Watchers").InnerXml = "<Watcher><Name>files</Name><Id>8</Id><Path>" & temp & "</Path><Filter>*.txt</Filter><Enabled>True</Enabled></Watcher>"
              End Sub)
        Dim packager As New RTMP.RTMPPackager("titles") With {.Id = 4242}
        svc.luaEngine.AddPackager(packager)
        ' The global runs counter counts calls. A second run for the same write would make the
        ' title "2:watched".
        svc.luaEngine.AddScript(Script("on8", "function on8(ev, id, text, src) runs = (runs or 0) + 1 SetMetadata(4242, 'TITLE', runs .. ':' .. text) end", 8))
        WriteFromShell(Path.Combine(temp, "np.txt"), "watched")
        ' The current title is the failure message, so a failed run shows what the script did
        ' write.
        Assert.True(WaitFor(Function() packager.GetMetadata("TITLE") = "1:watched"), packager.GetMetadata("TITLE"))
        ' Leaves a second to catch late duplicate events from the same write.
        Thread.Sleep(1000)
        Assert.Equal("1:watched", packager.GetMetadata("TITLE"))

        Dim settings = Newtonsoft.Json.Linq.JArray.Parse(SendHttp(CInt(Setting(doc, "webPort")), "GET", "/settings", sessionId:=AdminSession(svc)).Body)
        ' /settings answers with a JSON array. The element that has luaDataReceivers is found, and
        ' its value is parsed again as an array of receivers.
        Dim receivers = Newtonsoft.Json.Linq.JArray.Parse(settings.Children().First(Function(t) t("luaDataReceivers") IsNot Nothing)("luaDataReceivers").ToString)
        For Each name In {"tcpc", "axia", "zetta"}
            ' The name goes on both sides so a failing assertion says which receiver was shown as
            ' connected.
            Assert.Equal(name & " False", name & " " & CStr(receivers.Children().First(Function(r) r("Name").ToString = name)("IsConnected")))
        Next
    End Sub

    ' Job 3: onstart (kept in the database) runs after the start-up delay, onstop at stop.
    <Fact>
    Public Sub OnStartRunsAfterTheDelayAndOnStopAtStop()
        ' Port 0 gives an ephemeral port, which the onstart and onstop scripts send their
        ' datagrams to.
        Using listener As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Dim port = CType(listener.Client.LocalEndPoint, IPEndPoint).Port
            ' The scripts go straight into the shared database file before the service starts, so
            ' the engine has to load them from there.
            Using db As New LiteDB.LiteDatabase("Filename=" & Path.Combine(BaseDir, "cleanstreamserver.db") & ";Connection=shared")
                Dim scripts = db.GetCollection(Of LuaEngine.ScriptState)("luascripts")
                Dim onstart = Script("onstart", "function onstart() SendUdp(" & port & ", '127.0.0.1', 'started') end")
                Dim onstop = Script("onstop", "function onstop() SendUdp(" & port & ", '127.0.0.1', 'stopped') end")
                onstart.Id = 1
                onstop.Id = 2
                scripts.Insert(onstart)
                scripts.Insert(onstop)
            End Using
            ' This Start has no receivers callback, so only receiver 5 is set up.
            Start(delay:=2)
            ' The clock starts after StartService returns, so the lower bound of 1500 ms leaves
            ' slack below the two-second delay.
            Dim started = Stopwatch.StartNew()
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            ' A Receive with no datagram throws after 10 s instead of blocking the test.
            listener.Client.ReceiveTimeout = 10000
            Assert.Equal("started", Encoding.UTF8.GetString(listener.Receive(from)))
            Assert.InRange(started.ElapsedMilliseconds, 1500, 10000)
            svc.StopService()
            ' A fresh instance replaces the stopped one, so Dispose does not stop the service a
            ' second time.
            svc = New TestService()
            Assert.Equal("stopped", Encoding.UTF8.GetString(listener.Receive(from)))
        End Using
    End Sub

    ' Job 4: a script and a receiver added on the settings page and a persistent variable survive
    ' a restart.
    <Fact>
    Public Sub ScriptReceiverAndVariableSurviveARestart()
        Start()
        Dim sid = AdminSession(svc)
        Dim port = FreeUdpPort()
        Assert.Equal("Saved", Post("/addluareceiver", "type=udp&name=keep&port=" & port, sid))
        ' The receiver's Id is given by the service. It is kept to bind the script and to compare
        ' after the restart.
        Dim rx = svc.luaEngine.GetReceivers().Single(Function(r) r.Name = "keep")
        Using ack As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            ack.Client.ReceiveTimeout = 10000
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            ' The script answers once the variable is written (the engine opens the database file
            ' alone for each variable call, so the test reads it only then).
            Dim code = "function keep(ev, id, text, src) LoadOrCreatePersistantVariable('keepvar', text) UpdatePersistantVariable('keepvar', text) SendUdp(" &
                CType(ack.Client.LocalEndPoint, IPEndPoint).Port & ", '127.0.0.1', text) end"
            ' The Lua code is URL-escaped because it holds spaces, quotes and parentheses inside a
            ' form-encoded body.
            Assert.Equal("Saved", Post("/addluascript", "name=keep&functionName=keep&dataReceiverId=" & rx.Id & "&script=" & Uri.EscapeDataString(code), sid))
            ' Read again from the engine on each call, so after the restart it shows what was
            ' loaded from storage.
            Dim variable = Function() CStr(svc.luaEngine.GetAllCurrentVariables().Single(Function(v) v.Name = "keepvar").Value)
            SendUdp(port, "first")
            Assert.Equal("first", Encoding.UTF8.GetString(ack.Receive(from)))
            Assert.Equal("first", variable())

            ' The new TestService uses the same database file and Settings.xml, so whatever it
            ' shows was persisted.
            svc.StopService()
            svc = New TestService()
            svc.StartService()
            Assert.Contains(svc.luaEngine.GetScripts(), Function(s) s.FunctionName = "keep" AndAlso s.DataReceiverId = rx.Id)
            Assert.Contains(svc.luaEngine.GetReceivers(), Function(r) r.Name = "keep" AndAlso r.Id = rx.Id AndAlso r.Port = port)
            Assert.Equal("first", variable())
            SendUdp(port, "second")
            Assert.Equal("second", Encoding.UTF8.GetString(ack.Receive(from)))
            Assert.Equal("second", variable())
        End Using
        ' Dispose drops only the luascripts collection, so the variable is deleted here to keep it
        ' from later tests.
        svc.luaEngine.DeletePersistantVariable("keepvar")
    End Sub

    ' Issue 28: a script bound to the web server receiver, with a receiver added beside it, still
    ' runs on POST /lua after a restart.
    <Fact>
    Public Sub HttpReceiverScriptRunsAfterARestart()
        Start()
        Dim sid = AdminSession(svc)
        ' A receiver added beside the script. The restart below must still bind the script to the
        ' web server.
        Assert.Equal("Saved", Post("/addluareceiver", "type=udp&name=beside&port=" & FreeUdpPort(), sid))
        Using ack As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            ack.Client.ReceiveTimeout = 10000
            Dim from As New IPEndPoint(IPAddress.Any, 0)
            Dim code = "function onhttp(ev, id, text, src) SendUdp(" & CType(ack.Client.LocalEndPoint, IPEndPoint).Port & ", '127.0.0.1', text) end"
            ' Bound to the Id of the first service's web server. After the restart the same
            ' binding has to reach the new web server.
            Assert.Equal("Saved", Post("/addluascript", "name=onhttp&functionName=onhttp&dataReceiverId=" & svc.http.Id & "&script=" & Uri.EscapeDataString(code), sid))
            Assert.Equal("OK", Post("/lua", "hello-one", sid))
            Assert.Equal("hello-one", Encoding.UTF8.GetString(ack.Receive(from)))

            svc.StopService()
            svc = New TestService()
            svc.StartService()
            ' The session id from before the restart is reused, so the session has to survive the
            ' restart as well.
            Assert.Equal("OK", Post("/lua", "hello-two", sid))
            Assert.Equal("hello-two", Encoding.UTF8.GetString(ack.Receive(from)))
        End Using
    End Sub

    ' Job 5: a script's Email reaches the mail server of the settings, its Log the web pages that
    ' asked for debug messages.
    <Fact>
    Public Sub ScriptEmailAndLogReachMailAndDebugMessages()
        ' The local SMTP listener gives the port written into mailPort. Take below returns the
        ' message it received.
        Using smtp As New EmailTests.SmtpListener()
            Start(Sub(g)
                      g.SelectSingleNode("mailServer").InnerText = "127.0.0.1"
                      g.SelectSingleNode("mailPort").InnerText = smtp.Port.ToString
                      g.SelectSingleNode("mailFrom").InnerText = "cleanstream@localhost"
                  End Sub)
            Dim messages As New ConcurrentQueue(Of String)
            Using ws As New WebSocketSharp.WebSocket("ws://127.0.0.1:" & Setting(doc, "webPort") & "/")
                AddHandler ws.OnMessage, Sub(s, e) messages.Enqueue(e.Data)
                ws.Connect()
                ' Debug messages are turned on for this socket only. The reply is awaited before
                ' the script is added, so the Log line cannot arrive unseen.
                ws.Send("{""control"":""debugmsgon""}")
                Assert.True(WaitFor(Function() messages.Contains("Websocket Debug ON")), "debug messages on")
                ' Bound to receiver 5, so the datagram below sends "silence" through Log and
                ' Email.
                svc.luaEngine.AddScript(Script("alert", "function alert(ev, id, text, src) Log('lua says ' .. text) Email('Lua alert', text, 'ops@localhost') end", 5))
                SendUdp(udpPort, "silence")
                Assert.True(WaitFor(Function() messages.Contains("lua says silence")), "the Log line reaches the page")
            End Using
            ' Read after the socket closes. The mail is sent by the script's Email and does not
            ' depend on the page.
            Dim mail = smtp.Take()
            ' Exactly one recipient, the one the script named.
            Assert.Equal({"ops@localhost"}, mail.Recipients)
            Assert.Equal("Lua alert", mail.Message.Subject)
        End Using
    End Sub
End Class
