Imports System.IO
Imports System.Net
Imports System.Threading
Imports System.Security.Cryptography.X509Certificates
Imports System.Collections.Concurrent
Imports CleanStreamService
Imports WebSocketSharp
Imports WebSocketSharp.Server
Imports Xunit

''' <summary>
''' Issue 11: the web UI's live parts - meters and messages over the websocket at /, the Stereo
''' Tool UI relay at /websocket?port=N, listening to a unit's MP3, and HTTPS.
''' </summary>
Public Class LiveWebTests

    ''' <summary>
    ''' The service with one RTP unit loaded through LoadPlayerSettings, fed a 1 kHz tone of peak
    ''' Level (both channels) in real time, and an administrator's session.
    ''' </summary>
    Private NotInheritable Class LiveRun
        Implements IDisposable
        Public ReadOnly Service As New TestService()
        Public ReadOnly WebPort As Integer
        Public ReadOnly Unit As EncoderUnit
        ''' <summary>
        ''' The random SessionId also names the user ("live-" + id), so each run gets its own admin
        ''' user and session cookie.
        ''' </summary>
        Public ReadOnly SessionId As String = Guid.NewGuid.ToString("N")
        Private ReadOnly sender As RtpSender
        ''' <summary>
        ''' Guards against stopping twice, because a test may call Stop inside the Using block that
        ''' later calls Dispose.
        ''' </summary>
        Private stopped As Boolean

        ''' <summary>
        ''' The settings are written and the service started before the user and cookie go into its
        ''' database. The unit (player 7, delay delayMs) is loaded before the sender starts, so the
        ''' first packets reach a loaded unit.
        ''' </summary>
        Public Sub New(delayMs As Integer, level As Single)
            Dim rtpPort = FreeUdpPort()
            WebPort = CInt(Setting(WriteSettings(), "webPort"))
            Service.StartService()
            Service.db.GetCollection(Of csuser)("users").Insert(New csuser With {.Username = "live-" & SessionId, .isAdmin = True})
            Service.db.GetCollection(Of RPCookie)("cookies").Insert(New RPCookie With {.Username = "live-" & SessionId, .SessionID = SessionId})
            Unit = LoadUnits(Service, "<EncoderUnit><FriendlyName>Live</FriendlyName><AudioInputMode>RTP</AudioInputMode><AudioInput><Type>RTP</Type><BindAddress>127.0.0.1</BindAddress>" &
                             "<MulticastAddress></MulticastAddress><MulticastPort>" & rtpPort & "</MulticastPort></AudioInput>" &
                             "<Settings><PlayerID>7</PlayerID><AudioDelay>" & delayMs & "</AudioDelay></Settings></EncoderUnit>").Single()
            sender = New RtpSender(rtpPort, level, level)
        End Sub

        ''' <summary>
        ''' Changes the amplitude of the running sender on both channels. Callers then wait for the
        ''' meters to follow.
        ''' </summary>
        Public WriteOnly Property Level As Single
            Set(value As Single)
                sender.Left = value
                sender.Right = value
            End Set
        End Property

        Public Function Request(path As String) As HttpWebRequest
            Dim req = CType(WebRequest.Create("http://127.0.0.1:" & WebPort & path), HttpWebRequest)
            ' The JSESSIONID cookie carries the session inserted in New, and the 5 s timeouts keep
            ' a stalled request from hanging the test.
            req.Headers.Add("Cookie", "JSESSIONID=" & SessionId)
            req.Timeout = 5000
            req.ReadWriteTimeout = 5000
            Return req
        End Function

        Public Sub [Stop]()
            If stopped Then Exit Sub
            stopped = True
            ' The sender stops before the service, so no packets arrive at a service that is
            ' shutting down.
            sender.Dispose()
            Service.StopService()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            [Stop]()
        End Sub
    End Class

    ''' <summary>A level byte of the meter frame in dB (128 + n stands for -n dB).</summary>
    Private Shared Function Db(b As Byte) As Integer
        ' Bytes above 128 map to negative dB: 178 gives -50, 134 gives -6, and 255 gives -127, the
        ' lowest value a byte can express. Bytes up to 128 are returned unchanged.
        Return If(b > 128, 128 - b, CInt(b))
    End Function

    ' A level below -127 dB (a unit's MinDb of -130 in silence) still gives a meter frame, at -127 dB.
    <Fact>
    Public Sub MeterFrameHoldsALevelBelowAByte()
        Using run As New LiveRun(0, 0)
            run.Unit.MinDb = -130
            ' The meter source is built directly on the service's units. Its timer is disposed in
            ' Finally so it does not keep firing after the test.
            Dim socket As New cssocket(run.Service.EncoderUnits)
            Try
                Assert.True(WaitFor(Function() run.Unit.inLeftDB = -130))
                Dim frame = socket.GetMeterData()
                Assert.NotNull(frame)
                ' Byte 7 is the input left level. -130 cannot be encoded, yet a frame is still
                ' produced and shows -127.
                Assert.Equal(-127, Db(frame(7)))
            Finally
                socket.metertimer.Dispose()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub MeterFramesFollowRtpAudioAtBothRatesAndMessagesComeAsSwitched()
        Using run As New LiveRun(0, 0)
            Dim frames As New ConcurrentQueue(Of Byte())
            Dim texts As New ConcurrentQueue(Of String)
            Using ws As New WebSocket("ws://127.0.0.1:" & run.WebPort & "/")
                ' Binary messages are meter frames and text messages are notices. Concurrent
                ' queues are used because the handler runs on the socket's thread.
                AddHandler ws.OnMessage, Sub(s, e)
                                             If e.IsBinary Then frames.Enqueue(e.RawData) Else texts.Enqueue(e.Data)
                                         End Sub
                Dim closed As New ManualResetEvent(False)
                AddHandler ws.OnClose, Sub(s, e) closed.Set()
                ws.Connect()
                Assert.Equal(WebSocketState.Open, ws.ReadyState)

                ' metermsgon: a frame a second, for the one unit (player 7), then CPU and RAM.
                ws.Send("{""control"":""metermsgon""}")
                Thread.Sleep(2500)
                ' About 2.5 s at one frame a second; the range 1 to 3 allows for timer jitter.
                Assert.InRange(frames.Count, 1, 3)
                Dim frame As Byte() = Nothing
                frames.TryPeek(frame)
                Assert.Equal({60, 38}, frame.Take(2).Select(Function(b) CInt(b)))
                ' Bytes 2 and 3 read as a big-endian 16-bit value, and byte 4 is the unit's player
                ' id 7.
                Assert.Equal(25, frame(2) * 256 + frame(3))
                Assert.Equal(7, CInt(frame(4)))
                Assert.Equal({38, 62}, frame.Skip(27).Take(2).Select(Function(b) CInt(b)))
                Assert.Equal(32, frame.Length)

                ' fastmetermsgon: ten a second, and the levels (input, output after no delay) follow the tone.
                ws.Send("{""control"":""fastmetermsgon""}")
                ' 300 ms lets the rate switch take effect. The queue is then replaced, so only the
                ' following second counts: about ten frames, allowed 6 to 12.
                Thread.Sleep(300)
                frames = New ConcurrentQueue(Of Byte())
                Thread.Sleep(1000)
                Assert.InRange(frames.Count, 6, 12)
                Dim levels As Func(Of String) = Function()
                                                    Dim last As Byte() = frames.LastOrDefault()
                                                    ' Formats the last frame as "inL/inR -> outL/outR",
                                                    ' using bytes 7/8 for input and 5/6 for output.
                                                    Return If(last Is Nothing, "", Db(last(7)) & "/" & Db(last(8)) & " -> " & Db(last(5)) & "/" & Db(last(6)))
                                                End Function
                Assert.True(WaitFor(Function() levels() = "-50/-50 -> -50/-50", 3000), levels())
                run.Level = 0.5F
                ' Amplitude 0.5 is 20·log10(0.5) ≈ -6.02 dB, shown as -6. At 0.25 the value is ≈
                ' -12.04, shown as -12.
                Assert.True(WaitFor(Function() levels() = "-6/-6 -> -6/-6", 3000), levels())
                ' Bytes 17 and 18, big-endian, hold the RTP packet rate, which must exceed 100.
                Assert.True(frames.Last()(17) * 256 + frames.Last()(18) > 100, "RTP packets/s")
                run.Level = 0.25F
                Assert.True(WaitFor(Function() levels() = "-12/-12 -> -12/-12", 3000), levels())
                ' The RAM figure that GetCpuUsage takes every 5 s.
                Assert.True(WaitFor(Function() frames.Last()(30) * 256 + frames.Last()(31) > 0, 6000), "RAM in MB")

                ' slowmetermsgon, then metermsgoff: no more frames.
                ws.Send("{""control"":""slowmetermsgon""}")
                Thread.Sleep(300)
                frames = New ConcurrentQueue(Of Byte())
                Thread.Sleep(2500)
                Assert.InRange(frames.Count, 1, 3)
                ws.Send("{""control"":""metermsgoff""}")
                ' 1.1 s lets any frame already scheduled arrive before the queue is replaced. The
                ' next 1.5 s must then bring none.
                Thread.Sleep(1100)
                frames = New ConcurrentQueue(Of Byte())
                Thread.Sleep(1500)
                Assert.Empty(frames)

                ' Broadcasts reach every page; Axia and debug messages only a page that asked for them.
                run.Service.http.BroadcastMessage("broadcast 1")
                run.Service.SendAxiaWebSocket("axia 1")
                run.Service.http.BroadcastDebugMessage("debug 1")
                ' Before any opt-in, only the broadcast should reach the page.
                Assert.True(WaitFor(Function() texts.Contains("broadcast 1"), 3000))
                ws.Send("{""control"":""axiamsgon""}")
                ws.Send("{""control"":""debugmsgon""}")
                ' The reply to debugmsgon, sent after axiamsgon on the same socket, shows both
                ' switches were handled before "axia 2" and "debug 2" are sent.
                Assert.True(WaitFor(Function() texts.Contains("Websocket Debug ON"), 3000))
                run.Service.SendAxiaWebSocket("axia 2")
                run.Service.http.BroadcastDebugMessage("debug 2")
                ' The Axia text is matched with Contains because it may arrive wrapped. The debug
                ' text is matched exactly.
                Assert.True(WaitFor(Function() texts.Contains("debug 2") AndAlso texts.Any(Function(t) t.Contains("axia 2")), 3000), String.Join("|", texts))
                ws.Send("{""control"":""axiamsgoff""}")
                ' 500 ms lets axiamsgoff apply. Debug stays on, so "debug 3" still arrives.
                Thread.Sleep(500)
                run.Service.SendAxiaWebSocket("axia 3")
                run.Service.http.BroadcastDebugMessage("debug 3")
                Assert.True(WaitFor(Function() texts.Contains("debug 3"), 3000))
                ' An extra 300 ms gives a late "axia 3" time to show up before the negative check.
                Thread.Sleep(300)
                Assert.DoesNotContain(texts, Function(t) t.Contains("axia 1") OrElse t.Contains("axia 3") OrElse t = "debug 1")

                ' The service's stop closes the page's socket.
                run.Stop()
                Assert.True(closed.WaitOne(3000), "closed at stop")
            End Using
        End Using
    End Sub

    ''' <summary>Stands for a unit's Stereo Tool web UI socket: answers text with text and reverses binary.</summary>
    Public Class StereoToolStandIn
        Inherits WebSocketBehavior
        Protected Overrides Sub OnMessage(e As MessageEventArgs)
            ' Text comes back prefixed with "st:" and binary comes back reversed, so each answer
            ' shows both its direction and its content.
            If e.IsText Then Send("st:" & e.Data) Else Send(e.RawData.Reverse().ToArray())
        End Sub
    End Class

    <Fact>
    Public Sub StereoToolSocketRelaysTextAndBinaryBothWays()
        Dim stPort = FreePort()
        Dim st As New WebSocketServer(IPAddress.Loopback, stPort, False)
        st.AddWebSocketService(Of StereoToolStandIn)("/")
        st.Start()
        Dim svc As New TestService()
        Dim webPort = CInt(Setting(WriteSettings(), "webPort"))
        svc.StartService()
        Try
            Dim received As New ConcurrentQueue(Of MessageEventArgs)
            Using ws As New WebSocket("ws://127.0.0.1:" & webPort & "/websocket?port=" & stPort)
                AddHandler ws.OnMessage, Sub(s, e) received.Enqueue(e)
                ws.Connect()
                Assert.True(WaitFor(Function() st.WebSocketServices("/").Sessions.Count = 1, 3000), "the relay connects to 127.0.0.1:" & stPort)
                ws.Send("hello")
                ws.Send(New Byte() {1, 2, 3})
                Assert.True(WaitFor(Function() received.Count = 2, 3000), received.Count.ToString)
                Dim answers = received.ToArray()
                Assert.True(answers(0).IsText)
                Assert.Equal("st:hello", answers(0).Data)
                Assert.True(answers(1).IsBinary)
                ' The answers arrive in send order: text first, then {1,2,3} reversed to {3,2,1}.
                Assert.Equal(New Byte() {3, 2, 1}, answers(1).RawData)
                ' Closing the page's socket closes the relay's own.
                ws.Close()
                Assert.True(WaitFor(Function() st.WebSocketServices("/").Sessions.Count = 0, 3000))
            End Using
        Finally
            ' Both servers are stopped in Finally, even when an assertion fails.
            svc.StopService()
            st.Stop()
        End Try
    End Sub

    ''' <summary>What the listen route sends in about 2.5 s.</summary>
    Private Shared Function Listen(run As LiveRun, query As String) As Byte()
        Dim req = run.Request("/listen?" & query)
        Dim mp3 As New MemoryStream()
        Try
            Dim res = CType(req.GetResponse(), HttpWebResponse)
            Assert.Equal("audio/mpeg", res.ContentType)
            Dim body = res.GetResponseStream()
            Dim clock = Stopwatch.StartNew()
            Dim buffer(4095) As Byte
            While clock.ElapsedMilliseconds < 2500
                ' Read blocks, and the clock is checked only between reads, so one read can run
                ' past 2.5 s. The 5 s ReadWriteTimeout from Request bounds it.
                Dim n = body.Read(buffer, 0, buffer.Length)
                If n = 0 Then Exit While
                mp3.Write(buffer, 0, n)
            End While
        Finally
            ' The listener goes away: the stream never ends by itself.
            req.Abort()
        End Try
        Return mp3.ToArray()
    End Function

    <Fact>
    Public Sub ListenRouteStreamsMp3BeforeAndAfterTheDelay()
        ' The unit has a 1000 ms delay and a tone at amplitude 0.5.
        Using run As New LiveRun(1000, 0.5F)
            Dim log As New log4net.Appender.MemoryAppender()
            ' A memory appender on the service's logger collects log events for the error check
            ' below.
            CType(CleanStream.logger.Logger, log4net.Repository.Hierarchy.Logger).AddAppender(log)
            ' The tone has come through the delay.
            Assert.True(WaitFor(Function() run.Unit.outLeftDB = -6, 5000), run.Unit.outLeftDB.ToString)
            ' The unit is addressed by its GUID for pre-delay audio and by player id 7 with
            ' delay=post for post-delay audio.
            Dim pre = DecodeMp3(Listen(run, "id=" & run.Unit.EncoderUnitGuid.ToString))
            Dim post = DecodeMp3(Listen(run, "id=7&delay=post"))
            Assert.True(pre.Length > 48000 AndAlso post.Length > 48000, pre.Length & "/" & post.Length)
            ' Only the second half is checked, skipping the encoder's start. If the samples are
            ' 16-bit, half of full scale (32767) is about 16384, which falls inside 12000–20000
            ' and leaves room for MP3 coding error.
            Assert.InRange(pre.Skip(pre.Length \ 2).Max(Function(s) CInt(s)), 12000, 20000)
            Assert.InRange(post.Skip(post.Length \ 2).Max(Function(s) CInt(s)), 12000, 20000)
            ' The listeners that went away are dropped by the encoders.
            Assert.True(WaitFor(Function() run.Unit.predelayencoder.encodelist.Count = 0 AndAlso run.Unit.postdelayencoder.encodelist.Count = 0, 5000))
            ' An unknown GUID answers 404, which HttpWebRequest raises as a WebException.
            Dim ex = Assert.Throws(Of WebException)(Sub() run.Request("/listen?id=" & Guid.NewGuid.ToString).GetResponse())
            Assert.Equal(HttpStatusCode.NotFound, CType(ex.Response, HttpWebResponse).StatusCode)
            ' Issue 21: leaving logs no error; a unit deleted under a listener ends its response.
            Assert.Empty(log.GetEvents().Where(Function(e) e.Level >= log4net.Core.Level.Error).Select(Function(e) e.RenderedMessage))
            Using res = run.Request("/listen?id=7").GetResponse(), body = res.GetResponseStream()
                Dim buffer(4095) As Byte
                Assert.True(body.Read(buffer, 0, buffer.Length) > 0)
                ' The unit is deleted while this listener is still reading. The drain loop ends
                ' only when Read returns 0, so the response must end, or the 5 s read timeout
                ' throws.
                Assert.Equal(200, SendHttp(run.WebPort, "POST", "/deleteencoderunit", "guid=" & run.Unit.EncoderUnitGuid.ToString, run.SessionId).Status)
                While body.Read(buffer, 0, buffer.Length) > 0
                End While
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub UseSslServesHttpsWithTheCertificateFile()
        Dim folder = Path.Combine(Path.GetTempPath(), "live-ssl-" & Guid.NewGuid.ToString("N"))
        Directory.CreateDirectory(folder)
        Dim pfx = Path.Combine(folder, "web.pfx")
        Try
            For Each args In {"req -x509 -newkey rsa:2048 -nodes -keyout key.pem -out cert.pem -days 1 -subj /CN=127.0.0.1",
                              "pkcs12 -export -in cert.pem -inkey key.pem -out web.pfx -passout pass:live-pass -certpbe PBE-SHA1-3DES -keypbe PBE-SHA1-3DES -macalg sha1"}
                Using p = Process.Start(New ProcessStartInfo("openssl", args) With {.WorkingDirectory = folder, .UseShellExecute = False, .RedirectStandardError = True})
                    ' Stderr is read to the end before waiting, so a full error pipe cannot stall
                    ' openssl.
                    p.StandardError.ReadToEnd()
                    p.WaitForExit(20000)
                    Assert.Equal(0, p.ExitCode)
                End Using
            Next
            Dim webPort = CInt(Setting(WriteSettings(Sub(d)
                                                         ' useSSL, the certificate path and its password are
                                                         ' set in globalSettings before the service starts
                                                         ' and reads them.
                                                         d.SelectSingleNode("/configuration/globalSettings/useSSL").InnerText = "True"
                                                         d.SelectSingleNode("/configuration/globalSettings/sslCertPath").InnerText = pfx
                                                         d.SelectSingleNode("/configuration/globalSettings/sslCertPass").InnerText = "live-pass"
                                                     End Sub), "webPort"))
            Dim svc As New TestService()
            svc.StartService()
            Try
                Dim req = CType(WebRequest.Create("https://127.0.0.1:" & webPort & "/login.html"), HttpWebRequest)
                req.Timeout = 10000
                Dim seen As String = Nothing
                ' The callback accepts the self-signed certificate, which chains to no known root,
                ' and records its hash for the thumbprint check.
                req.ServerCertificateValidationCallback = Function(sender, cert, chain, errors)
                                                              seen = cert.GetCertHashString()
                                                              Return True
                                                          End Function
                Using res = CType(req.GetResponse(), HttpWebResponse), reader As New StreamReader(res.GetResponseStream())
                    Assert.Equal(HttpStatusCode.OK, res.StatusCode)
                    Assert.Contains("<form", reader.ReadToEnd())
                End Using
                ' GetCertHashString and Thumbprint both give the SHA-1 hash as hex, so equal
                ' values show the server presented the configured PFX.
                Assert.Equal(New X509Certificate2(pfx, "live-pass").Thumbprint, seen)
            Finally
                svc.StopService()
            End Try
        Finally
            ' The certificate folder is deleted in the outer Finally, even when openssl or the
            ' HTTPS request fails.
            Directory.Delete(folder, True)
        End Try
    End Sub
End Class
