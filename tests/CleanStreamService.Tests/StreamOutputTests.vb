Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Xml
Imports CleanStreamService
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' A Debian server run on 127.0.0.1 from a configuration written to a temporary folder, stopped
''' by Dispose. A missing binary fails the test: CI installs nginx, libnginx-mod-rtmp and icecast2.
''' </summary>
Public Class StreamServer
    Implements IDisposable

    ''' <summary>
    ''' Each server gets its own two ports and its own folder. Field initializers run before the
    ''' constructor body, so config(Me) below already sees Port, HttpPort and Folder set.
    ''' </summary>
    Public ReadOnly Port As Integer = FreePort()
    Public ReadOnly HttpPort As Integer = FreePort()
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "cs-streams-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly server As Process

    ''' <summary>
    ''' exe is the binary to run. config builds the configuration text from this instance, and args
    ''' may hold {conf} and {dir}, which are replaced with the written file's path and the folder.
    ''' </summary>
    Protected Sub New(exe As String, config As Func(Of StreamServer, String), args As String)
        Directory.CreateDirectory(Folder)
        File.WriteAllText(Path.Combine(Folder, "server.conf"), config(Me))
        ' UseShellExecute must be False for the output and error streams to be redirected.
        server = Process.Start(New ProcessStartInfo(exe, args.Replace("{conf}", Path.Combine(Folder, "server.conf")).Replace("{dir}", Folder)) With {
            .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True})
        ' Reading both redirected streams asynchronously keeps the pipes drained, so a server that
        ' logs a lot cannot stall on a full pipe.
        server.BeginOutputReadLine()
        server.BeginErrorReadLine()
        ' Polls every 100 ms for up to WaitFor's default 10 s. Tests use both ports, so both must
        ' accept connections; otherwise the constructor throws and the fixture fails.
        If Not WaitFor(Function() Listens(Port) AndAlso Listens(HttpPort)) Then Throw New Exception(exe & " does not listen")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Kill is called only while the process still runs.
        If Not server.HasExited Then server.Kill()
        ' Waits up to 5 s for the server to exit before its folder, with the configuration and
        ' logs, is deleted recursively.
        server.WaitForExit(5000)
        Directory.Delete(Folder, True)
    End Sub

    ''' <summary>The body of a GET on the server's HTTP port, "" when it fails.</summary>
    Public Function Fetch(path As String) As String
        ' UTF-8 decoding keeps non-ASCII titles in the status JSON intact; the icecast title test
        ' depends on it.
        Using client As New WebClient() With {.Encoding = Text.Encoding.UTF8}
            Try
                Return client.DownloadString("http://127.0.0.1:" & HttpPort & path)
            Catch ex As WebException
                ' A refused connection or an error status gives "", which callers treat as "not
                ' there yet" while polling.
                Return ""
            End Try
        End Using
    End Function
End Class

''' <summary>nginx with the RTMP module: application "live" (meta copy, for titles) and /stat.</summary>
Public Class NginxRtmp
    Inherits StreamServer
    Public Sub New()
        ' nginx stays in the foreground as one process, so the started process is the server that
        ' Dispose kills. Its pid, error log and every temp path go into Folder. RTMP listens on
        ' Port with application live, and HTTP listens on HttpPort with /stat.
        MyBase.New("nginx", Function(s) "daemon off; master_process off; pid " & s.Folder & "/nginx.pid; error_log " & s.Folder & "/error.log;" & vbLf &
                       "load_module /usr/lib/nginx/modules/ngx_rtmp_module.so; events { worker_connections 64; }" & vbLf &
                       "rtmp { server { listen 127.0.0.1:" & s.Port & "; application live { live on; meta copy; } } }" & vbLf &
                       "http { access_log off; client_body_temp_path " & s.Folder & "; proxy_temp_path " & s.Folder & "; fastcgi_temp_path " & s.Folder &
                       "; uwsgi_temp_path " & s.Folder & "; scgi_temp_path " & s.Folder & ";" & vbLf &
                       "  server { listen 127.0.0.1:" & s.HttpPort & "; location /stat { rtmp_stat all; } } }", "-e {dir}/error.log -c {conf}")
    End Sub
End Class

''' <summary>
''' icecast2 on two ports (the first for the source, the second for listeners and status alike).
''' It refuses to run as root without changeowner, and ignores changeowner otherwise.
''' </summary>
Public Class Icecast2
    Inherits StreamServer
    ''' <summary>
    ''' This is the default password in IcecastOutputTests.StartUnit and the value the
    ''' wrong-password test switches to.
    ''' </summary>
    Public Const SourcePassword As String = "hackme-src"
    Public Sub New()
        ' The first listen-socket uses Port and the second uses HttpPort, both on 127.0.0.1. Logs
        ' go into Folder, and the source password is the constant above.
        MyBase.New("icecast2", Function(s) "<icecast><location>test</location><admin>cs@localhost</admin><hostname>127.0.0.1</hostname>" &
                       "<limits><sources>4</sources></limits><authentication><source-password>" & SourcePassword & "</source-password>" &
                       "<admin-user>admin</admin-user><admin-password>hackme-admin</admin-password></authentication>" &
                       "<listen-socket><port>" & s.Port & "</port><bind-address>127.0.0.1</bind-address></listen-socket>" &
                       "<listen-socket><port>" & s.HttpPort & "</port><bind-address>127.0.0.1</bind-address></listen-socket>" &
                       "<paths><basedir>/usr/share/icecast2</basedir><logdir>" & s.Folder & "</logdir><webroot>/usr/share/icecast2/web</webroot>" &
                       "<adminroot>/usr/share/icecast2/admin</adminroot></paths><logging><accesslog>-</accesslog><errorlog>-</errorlog></logging>" &
                       "<security><chroot>0</chroot><changeowner><user>nobody</user><group>nogroup</group></changeowner></security></icecast>", "-c {conf}")
    End Sub
End Class

''' <summary>
''' The service with a unit loaded from its Settings XML through LoadPlayerSettings (RTP input,
''' outputsXml written as SaveSettings writes the unit's rtmpPackageManagers or
''' icecastPackageManagers), fed RTP L24 by the test.
''' </summary>
Friend Class StreamUnitRun
    Implements IDisposable

    ''' <summary>
    ''' Started in the constructor and stopped in Dispose, so each run owns one service.
    ''' </summary>
    Public ReadOnly Service As New TestService()
    Public ReadOnly Unit As EncoderUnit
    Public ReadOnly WebPort As Integer
    Public ReadOnly SessionId As String
    ''' <summary>
    ''' Filled from the unit's BroadcastMessage event while the test thread reads it, hence a
    ''' concurrent queue; its enumeration is a snapshot.
    ''' </summary>
    Public ReadOnly Broadcasts As New Concurrent.ConcurrentQueue(Of String)
    Private ReadOnly outputsXml As String
    ''' <summary>
    ''' The port the unit's RTP input binds to (its MulticastPort) and the port SendRtp sends to.
    ''' </summary>
    Private ReadOnly rtpPort As Integer = FreePort()
    ''' <summary>
    ''' Cleared by Dispose to end the sender loop.
    ''' </summary>
    Private sending As Boolean = True
    Private ReadOnly sender As Thread

    Public Sub New(outputsXml As String)
        Me.outputsXml = outputsXml
        ' Settings.xml is written before the service starts. WebPort is read from that same
        ' written document, and the HTTP helpers below send to it.
        WebPort = CInt(Setting(WriteSettings(), "webPort"))
        Service.StartService()
        ' AdminSession inserts into the service's database, so it runs after StartService.
        SessionId = AdminSession(Service)
        Unit = LoadUnits(Service, "<EncoderUnit><FriendlyName>Streams</FriendlyName><AudioInputMode>RTP</AudioInputMode><AudioInput><Type>RTP</Type>" &
                         "<BindAddress>127.0.0.1</BindAddress><MulticastAddress /><MulticastPort>" & rtpPort & "</MulticastPort></AudioInput>" &
                         "<Settings><PlayerID>1</PlayerID></Settings>" & outputsXml & "</EncoderUnit>").Single()
        ' From here on every broadcast of this unit is queued for BroadcastStates.
        AddHandler Unit.BroadcastMessage, Sub(m) Broadcasts.Enqueue(m)
        ' A background thread cannot keep the test process alive if Dispose is not reached.
        sender = New Thread(AddressOf SendRtp) With {.IsBackground = True}
        sender.Start()
    End Sub

    ''' <summary>SaveSettings writes back every value of the outputs the unit was loaded with.</summary>
    Public Sub AssertSavedAsLoaded()
        ' SaveSettings writes the file that is loaded back from SettingsPath two lines below.
        Service.SaveSettings()
        Dim given As New XmlDocument()
        given.LoadXml(outputsXml)
        Dim saved As New XmlDocument()
        saved.Load(SettingsPath)
        ' Collects the elements that have no child elements, in document order, as name=value. For
        ' example, <Output><Id>1</Id><Password /></Output> gives "Id=1;Password=". Names, values
        ' and order must therefore all match.
        Dim leaves = Function(n As XmlNode) String.Join(";", n.SelectNodes(".//*[not(*)]").Cast(Of XmlNode).Select(Function(x) x.Name & "=" & x.InnerText))
        ' The saved side is found by the given root's name under an EncoderUnit, for example
        ' //EncoderUnit/rtmpPackageManagers.
        Assert.Equal(leaves(given.DocumentElement), leaves(saved.SelectSingleNode("//EncoderUnit/" & given.DocumentElement.Name)))
    End Sub

    ''' <summary>48 kHz stereo L24 (dynamic payload type 97), 5 ms a packet, a 440/660 Hz tone.</summary>
    Private Sub SendRtp()
        Using udp As New UdpClient()
            Dim clock = Stopwatch.StartNew()
            Dim seq As Integer = 0
            While sending
                ' Packet seq is due at seq×5 ms; packet 200, for example, is not sent before 1000
                ' ms. When the loop falls behind, packets go out back to back until it catches up,
                ' so the average stays at 200 packets a second.
                If seq * 5 > clock.ElapsedMilliseconds Then
                    Thread.Sleep(1)
                    Continue While
                End If
                ' A 12-byte RTP header plus 240 frames × 2 channels × 3 bytes gives 1452 bytes.
                ' 240 frames at 48 kHz is 5 ms.
                Dim packet(12 + 240 * 6 - 1) As Byte
                ' &H80 is RTP version 2 with no padding, extension or CSRCs. Byte 1 is marker 0
                ' with payload type 97.
                packet(0) = &H80 : packet(1) = 97
                ' The sequence number is written big-endian from seq's low 16 bits, so it wraps
                ' after 65535.
                packet(2) = CByte((seq >> 8) And &HFF) : packet(3) = CByte(seq And &HFF)
                ' The RTP timestamp counts samples at 48 kHz, so it advances by 240 each packet.
                Dim ts As Integer = seq * 240
                packet(4) = CByte((ts >> 24) And &HFF) : packet(5) = CByte((ts >> 16) And &HFF) : packet(6) = CByte((ts >> 8) And &HFF) : packet(7) = CByte(ts And &HFF)
                ' The last SSRC byte; bytes 8 to 10 stay zero. Every packet carries the same SSRC,
                ' so the receiver sees one source.
                packet(11) = 42
                For f = 0 To 239
                    For c = 0 To 1
                        ' The sample time is (ts+f)/48000 s, with 440 Hz on the left channel and
                        ' 660 Hz on the right. An amplitude of 4,000,000 is under half the 24-bit
                        ' maximum of 8,388,607.
                        Dim v As Integer = CInt(Math.Sin(2 * Math.PI * If(c = 0, 440, 660) * (ts + f) / 48000.0) * 4000000)
                        ' Frames are interleaved, left then right. For example, f=1, c=1 starts at
                        ' 12+6+3 = 21.
                        Dim i = 12 + f * 6 + c * 3
                        ' The low 24 bits of v are written big-endian. Arithmetic shifts with
                        ' masking turn a negative v into 24-bit two's complement.
                        packet(i) = CByte((v >> 16) And &HFF) : packet(i + 1) = CByte((v >> 8) And &HFF) : packet(i + 2) = CByte(v And &HFF)
                    Next
                Next
                udp.Send(packet, packet.Length, "127.0.0.1", rtpPort)
                seq += 1
            End While
        End Using
    End Sub

    ''' <summary>GET /settings as the logged-in administrator: the first unit's settings.</summary>
    Public Function UnitSettings() As JObject
        ' The admin cookie from AdminSession authorises the request, and the body is a JSON array.
        Dim settings = JArray.Parse(SendHttp(WebPort, "GET", "/settings", sessionId:=SessionId).Body)
        ' Takes the first array element that has an "EncoderUnit" key and returns that key's first
        ' entry.
        Return CType(settings.Cast(Of JToken)().First(Function(x) x("EncoderUnit") IsNot Nothing)("EncoderUnit")(0), JObject)
    End Function

    ''' <summary>The states of the "rtmp" or "icecast" socket messages the unit broadcast to the web pages.</summary>
    Public Function BroadcastStates(kind As String) As Integer()
        ' Each message is a JSON array; element 0 may hold a property named kind, for example
        ' "rtmp". Inside it, kind & "Socket" is a JSON string that is parsed again for State.
        ' Messages without kind are skipped, and states keep their queue order.
        Return Broadcasts.Select(Function(m) JArray.Parse(m)(0)(kind)).Where(Function(x) x IsNot Nothing).
            Select(Function(x) CInt(JObject.Parse(x(kind & "Socket").ToString)("State"))).ToArray()
    End Function

    ''' <summary>The unit's header in the meters the web page gets (cssocket), from its player id on.</summary>
    Public Function Meters() As Byte()
        ' A fresh cssocket over the service's current units reads the meter bytes once.
        Dim socket As New cssocket(Service.EncoderUnits)
        Try
            ' Dropping the first 4 bytes makes index 0 the player id, so the tests' indexes 6, 7,
            ' 10 and 11 count from there.
            Return socket.GetMeterData().Skip(4).ToArray()
        Finally
            ' In Finally, the socket's meter timer is disposed even when GetMeterData throws.
            socket.metertimer.Dispose()
        End Try
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The sender stops before the service does. Its loop only sleeps 1 ms at a time, so Join,
        ' which waits at most 2 s, normally returns quickly.
        sending = False
        sender.Join(2000)
        Service.StopService()
    End Sub

    ''' <summary>ffprobe decoding 2 s of the stream at url (killed after 20 s): its audio stream and format tags.</summary>
    Public Shared Function Probe(url As String) As JObject
        ' -rw_timeout is in microseconds, so 10 s. -read_intervals %+2 reads the first 2 s, and
        ' -count_frames fills nb_read_frames. Only the first audio stream is shown, as JSON.
        Dim args = "-v error -rw_timeout 10000000 -read_intervals %+2 -count_frames -select_streams a:0 " &
                   "-show_entries stream=codec_name,sample_rate,channels,bit_rate,nb_read_frames:format_tags -of json " & url
        Using p = Process.Start(New ProcessStartInfo("ffprobe", args) With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' Output is read while ffprobe runs, so a full pipe cannot block it. After a kill at
            ' 20 s, Result holds whatever was written, and JObject.Parse throws if that is not
            ' JSON, failing the test.
            Dim output = p.StandardOutput.ReadToEndAsync()
            If Not p.WaitForExit(20000) Then p.Kill()
            Return JObject.Parse(output.Result)
        End Using
    End Function
End Class

''' <summary>
''' Issue 8: a unit's RTMP output publishes to nginx with libnginx-mod-rtmp; its state reaches the
''' meters and the settings JSON; a stopped output leaves the server; titles go into the stream.
''' </summary>
Public Class RtmpOutputTests
    Implements IClassFixture(Of NginxRtmp)

    ''' <summary>
    ''' IClassFixture gives every test in this class the same nginx. Each test therefore uses its
    ''' own stream name, and the assembly turns off parallel tests.
    ''' </summary>
    Private ReadOnly nginx As NginxRtmp

    Public Sub New(nginx As NginxRtmp)
        Me.nginx = nginx
    End Sub

    Private Function StartUnit(stream As String) As StreamUnitRun
        Return New StreamUnitRun("<rtmpPackageManagers><rtmpPackageManager><CodecProfile>AACPlusStereo</CodecProfile><AudioDelay>0</AudioDelay><Bitrate>64000</Bitrate>" &
                                 "<Name>Rtmp</Name><Id>5</Id><DaysToKeep>7</DaysToKeep><InternallyTriggered>False</InternallyTriggered><Outputs><Output><Id>1</Id>" &
                                 "<Host>127.0.0.1</Host><Name>nginx</Name><PublishPath>live</PublishPath><StreamName>" & stream & "</StreamName><Password />" &
                                 "<Port>" & nginx.Port & "</Port><Username /></Output></Outputs></rtmpPackageManager></rtmpPackageManagers>")
    End Function

    Private Function Socket(run As StreamUnitRun) As RTMP.RTMPSocket
        ' The first socket of the first RTMP manager. After outputs are removed and added, this
        ' names whichever socket is first then.
        Return run.Unit.RTMPPackageManagers(0).rtmpPackager.RTMPSockets(0)
    End Function

    <Fact>
    Public Sub RtpUnitPublishesDecodableAacToNginx()
        Using run = StartUnit("job1")
            Assert.True(WaitFor(Function() Socket(run).State = RTMP.RTMPSocket.ClientState.Playing), "the output publishes")
            Dim stream = StreamUnitRun.Probe("rtmp://127.0.0.1:" & nginx.Port & "/live/job1")("streams")(0)
            Assert.Equal("aac", stream("codec_name").ToString)
            Assert.Equal("48000", stream("sample_rate").ToString)
            Assert.Equal(2, CInt(stream("channels")))
            Assert.True(CInt(stream("nb_read_frames")) > 50, "2 s of decoded AAC frames")

            ' The round trip of every output value is checked while the output runs.
            run.AssertSavedAsLoaded()
        End Using
    End Sub

    <Fact>
    Public Sub StateReachesMetersAndSettingsAndStoppedOutputLeaves()
        Using run = StartUnit("job2")
            Assert.True(WaitFor(Function() Socket(run).State = RTMP.RTMPSocket.ClientState.Playing))
            ' /stat lists each published stream as a <name> element. nginx shows it some time
            ' after publishing starts, so it is polled.
            Assert.True(WaitFor(Function() nginx.Fetch("/stat").Contains("<name>job2</name>")), "nginx lists the stream")
            ' Header bytes from the player id: ..., outputs connected, outputs in all.
            Dim meters = run.Meters()
            Assert.Equal({1, 1}, {CInt(meters(6)), CInt(meters(7))})
            ' rtmpPackagers holds JSON as a string, which is parsed again before the first
            ' packager's RTMPSockets are read.
            Dim sockets = JArray.Parse(run.UnitSettings()("rtmpPackagers").ToString)(0)("rtmpPackager")("RTMPSockets")
            Assert.Equal(CInt(RTMP.RTMPSocket.ClientState.Playing), CInt(sockets(0)("State")))

            run.Unit.RTMPPackageManagers(0).StopPackager()
            ' Checked without waiting: StopPackager has set Stopped by the time it returns.
            Assert.Equal(RTMP.RTMPSocket.ClientState.Stopped, Socket(run).State)
            ' nginx drops the stream after a delay, so this is polled.
            Assert.True(WaitFor(Function() Not nginx.Fetch("/stat").Contains("<name>job2</name>")), "the stream leaves nginx")
            ' One output stays configured while none is connected.
            Assert.Equal({0, 1}, {CInt(run.Meters()(6)), CInt(run.Meters()(7))})
            sockets = JArray.Parse(run.UnitSettings()("rtmpPackagers").ToString)(0)("rtmpPackager")("RTMPSockets")
            Assert.Equal(CInt(RTMP.RTMPSocket.ClientState.Stopped), CInt(sockets(0)("State")))

            ' Started again it publishes again; the web pages are told each change.
            run.Unit.RTMPPackageManagers(0).StartPackager()
            Assert.True(WaitFor(Function() nginx.Fetch("/stat").Contains("<name>job2</name>")))
            ' Only the tail is checked, so states from the first start don't matter. The last four
            ' broadcasts must be exactly these, in this order.
            Assert.True(WaitFor(Function() String.Join(",", run.BroadcastStates("rtmp")).EndsWith("0,1,2,3")), "stopped, connecting, connected, publishing")
        End Using
    End Sub

    <Fact>
    Public Sub SetMetadataTitleIsKeptAndSentInTheStream()
        Using run = StartUnit("job3")
            Assert.True(WaitFor(Function() Socket(run).State = RTMP.RTMPSocket.ClientState.Playing))
            Dim packager = run.Unit.RTMPPackageManagers(0).rtmpPackager
            packager.SetMetadata("TITLE", "Morning News")
            ' Set as "TITLE" and read as "title": the assertion needs the lookup to ignore case.
            Assert.Equal("Morning News", packager.GetMetadata("title"))
            ' Dequeue takes the oldest history entry; its Item3 is the title.
            Assert.Equal("Morning News", packager.MetadataHistory.Dequeue().Item3)
            Dim probe = StreamUnitRun.Probe("rtmp://127.0.0.1:" & nginx.Port & "/live/job3")
            ' nginx's meta copy passes the title through to players, where ffprobe reports it as a
            ' format tag.
            Assert.Equal("Morning News", probe("format")("tags")("title").ToString)

            ' The web page replaces an edited output with a new one: it carries the title too.
            run.Unit.RemoveRtmpPackagerOutput(5, Socket(run).Id)
            run.Unit.AddRtmpPackagerOutput(5, New RTMP.RTMPSocket With {.Host = "127.0.0.1", .Port = nginx.Port, .PublishPath = "live", .StreamName = "job3b"})
            Assert.True(WaitFor(Function() Socket(run).State = RTMP.RTMPSocket.ClientState.Playing))
            probe = StreamUnitRun.Probe("rtmp://127.0.0.1:" & nginx.Port & "/live/job3b")
            Assert.Equal("Morning News", probe("format")("tags")("title").ToString)
        End Using
    End Sub

    <Fact>
    Public Sub RefusedPublishIsNotCountedAndRetried()
        ' nginx takes one publisher a stream name: the second output is refused (BadName).
        Using run = StartUnit("busy")
            ' The same stream name as the first output, so only one of the two can publish.
            run.Unit.AddRtmpPackagerOutput(5, New RTMP.RTMPSocket With {.Name = "second", .Host = "127.0.0.1", .Port = nginx.Port, .PublishPath = "live", .StreamName = "busy"})
            Dim sockets = run.Unit.RTMPPackageManagers(0).rtmpPackager.RTMPSockets
            ' Both conditions must hold in the same poll: one output publishing and one refused.
            Assert.True(WaitFor(Function() sockets.Count(Function(x) x.State = RTMP.RTMPSocket.ClientState.Playing) = 1 AndAlso
                                           sockets.Count(Function(x) x.State = RTMP.RTMPSocket.ClientState.Disconnected) = 1))
            ' OutputStatus reads "connected\total", here 1 of 2, matching the meter bytes checked
            ' next.
            Assert.Equal("1\2", run.Unit.RTMPPackageManagers(0).OutputStatus)
            Dim meters = run.Meters()
            Assert.Equal({1, 2}, {CInt(meters(6)), CInt(meters(7))})
            ' Once the first output is deleted, the second publishes on its next try.
            run.Unit.RemoveRtmpPackagerOutput(5, sockets.First(Function(x) x.State = RTMP.RTMPSocket.ClientState.Playing).Id)
            Assert.True(WaitFor(Function() run.Unit.RTMPPackageManagers(0).OutputStatus = "1\1"))
        End Using
    End Sub
End Class

''' <summary>
''' Issue 9: a unit's Icecast output streams MP3 to icecast2; its state reaches the meters and
''' the settings JSON; a stopped output leaves the mount; titles show in the server's status.
''' </summary>
Public Class IcecastOutputTests
    Implements IClassFixture(Of Icecast2)

    Private ReadOnly server As Icecast2

    Public Sub New(server As Icecast2)
        Me.server = server
    End Sub

    ''' <summary>
    ''' One MP3 output at 128 kbit/s with source credentials and genre News. The manager Id 6 is the
    ''' id the bitrate test posts.
    ''' </summary>
    Private Function StartUnit(mount As String, Optional password As String = Icecast2.SourcePassword) As StreamUnitRun
        Return New StreamUnitRun("<icecastPackageManagers><icecastPackageManager><CodecProfile>MP3Stereo</CodecProfile><AudioDelay>0</AudioDelay><Bitrate>128000</Bitrate>" &
                                 "<Name>Ice</Name><Id>6</Id><DaysToKeep>7</DaysToKeep><InternallyTriggered>False</InternallyTriggered><Outputs><Output><Id>1</Id>" &
                                 "<Host>127.0.0.1</Host><Name>icecast</Name><Mount>" & mount & "</Mount><StreamName>CleanStream test</StreamName><Password>" & password &
                                 "</Password><Port>" & server.Port & "</Port><Username>source</Username><URL /><Genre>News</Genre><Description /></Output></Outputs>" &
                                 "</icecastPackageManager></icecastPackageManagers>")
    End Function

    ''' <summary>
    ''' The first socket of the first Icecast manager.
    ''' </summary>
    Private Function Socket(run As StreamUnitRun) As Icecast.IcecastSocket
        Return run.Unit.IcecastPackageManagers(0).icecastPackager.IcecastSockets(0)
    End Function

    Private Function Mount(name As String) As JToken
        ' "" means the status page could not be fetched, which counts as no mount yet.
        Dim status = server.Fetch("/status-json.xsl")
        If status = "" Then Return Nothing
        Dim source = JObject.Parse(status)("icestats")("source")
        If source Is Nothing Then Return Nothing
        ' icestats.source is a single object when one mount exists and an array when several do;
        ' both become an array.
        Dim sources As JToken() = If(TypeOf source Is JArray, source.ToArray(), {source})
        Return sources.FirstOrDefault(Function(s) s("listenurl").ToString.EndsWith(name))
    End Function

    <Fact>
    Public Sub RtpUnitStreamsDecodableMp3ToIcecast()
        Using run = StartUnit("/job1")
            Assert.True(WaitFor(Function() Socket(run).State = Icecast.IcecastSocket.ClientState.Connected), "the source is accepted")
            Dim stream = StreamUnitRun.Probe("http://127.0.0.1:" & server.Port & "/job1")("streams")(0)
            Assert.Equal("mp3", stream("codec_name").ToString)
            Assert.Equal(2, CInt(stream("channels")))
            Assert.True(CInt(stream("nb_read_frames")) > 50, "2 s of decoded MP3 frames")
            ' The genre from the output's settings shows up in the server's status.
            Assert.Equal("News", Mount("/job1")("genre").ToString)
            run.AssertSavedAsLoaded()
        End Using
    End Sub

    <Fact>
    Public Sub StateReachesMetersAndSettingsAndStoppedOutputLeaves()
        Using run = StartUnit("/job2")
            Assert.True(WaitFor(Function() Socket(run).State = Icecast.IcecastSocket.ClientState.Connected))
            Assert.True(WaitFor(Function() Mount("/job2") IsNot Nothing), "icecast lists the mount")
            ' Header bytes from the player id: outputs connected and in all, then Icecast connected and in all.
            Dim meters = run.Meters()
            ' Bytes 6 and 7 count all of the unit's outputs, while 10 and 11 count only Icecast
            ' outputs.
            Assert.Equal({1, 1, 1, 1}, {CInt(meters(6)), CInt(meters(7)), CInt(meters(10)), CInt(meters(11))})
            Dim sockets = JArray.Parse(run.UnitSettings()("icecastPackagers").ToString)(0)("icecastPackager")("IcecastSockets")
            Assert.Equal(CInt(Icecast.IcecastSocket.ClientState.Connected), CInt(sockets(0)("State")))

            run.Unit.IcecastPackageManagers(0).StopPackager()
            Assert.Equal(Icecast.IcecastSocket.ClientState.Stopped, Socket(run).State)
            Assert.True(WaitFor(Function() Mount("/job2") Is Nothing), "the mount is gone")
            meters = run.Meters()
            ' After the stop only the Icecast counts are checked: 0 connected of 1.
            Assert.Equal({0, 1}, {CInt(meters(10)), CInt(meters(11))})
            sockets = JArray.Parse(run.UnitSettings()("icecastPackagers").ToString)(0)("icecastPackager")("IcecastSockets")
            Assert.Equal(CInt(Icecast.IcecastSocket.ClientState.Stopped), CInt(sockets(0)("State")))

            ' Started again it streams again; the web pages are told each change.
            run.Unit.IcecastPackageManagers(0).StartPackager()
            Assert.True(WaitFor(Function() Mount("/job2") IsNot Nothing))
            ' Icecast sockets broadcast three states, where RTMP sockets broadcast four.
            Assert.True(WaitFor(Function() String.Join(",", run.BroadcastStates("icecast")).EndsWith("0,1,2")), "stopped, connecting, streaming")
        End Using
    End Sub

    <Fact>
    Public Sub SetMetadataTitleShowsInServerStatus()
        Using run = StartUnit("/job3")
            Assert.True(WaitFor(Function() Socket(run).State = Icecast.IcecastSocket.ClientState.Connected))
            Dim packager = run.Unit.IcecastPackageManagers(0).icecastPackager
            ' A non-ASCII title checks that the encoding holds from SetMetadata to
            ' status-json.xsl, which Fetch decodes as UTF-8.
            packager.SetMetadata("TITLE", "Café at 8")
            Assert.Equal("Café at 8", packager.MetadataHistory.Dequeue().Item3)
            ' The server shows the new title only after it handles the update, so it is polled.
            Assert.True(WaitFor(Function()
                                    Dim m = Mount("/job3")
                                    Return m IsNot Nothing AndAlso m("title") IsNot Nothing AndAlso m("title").ToString = "Café at 8"
                                End Function), "the mount's title in status-json.xsl")
        End Using
    End Sub

    ' Issue 22 job 2: a new bitrate from the web route reaches the running stream.
    <Fact>
    Public Sub BitrateFromTheWebRouteReachesTheRunningStream()
        Using run = StartUnit("/job5")
            Assert.True(WaitFor(Function() Socket(run).State = Icecast.IcecastSocket.ClientState.Connected), "the source is accepted")
            ' The form names the unit by its GUID and the manager by Id 6, and sets the bitrate
            ' from 128000 down to 64000.
            Dim form = "encoderGuid=" & run.Unit.EncoderUnitGuid.ToString & "&id=6&bitrate=64000"
            ' HttpAnswer.ToString is "status body": the route answers 200 with the manager id as
            ' its body.
            Assert.Equal("200 6", SendHttp(run.WebPort, "POST", "/updateicecastencoderinstance", form, run.SessionId).ToString)
            ' After the change the output has to be connected again and the mount listed before
            ' probing.
            Assert.True(WaitFor(Function() Socket(run).State = Icecast.IcecastSocket.ClientState.Connected AndAlso Mount("/job5") IsNot Nothing))
            ' ffprobe's bit_rate must equal the new bitrate, not the 128000 from the unit's
            ' settings.
            Assert.Equal(64000, CInt(StreamUnitRun.Probe("http://127.0.0.1:" & server.Port & "/job5")("streams")(0)("bit_rate")))
        End Using
    End Sub

    <Fact>
    Public Sub WrongPasswordIsRefusedUntilItIsRight()
        ' The mount is given without a slash; Mount still finds it, because listenurl ends in
        ' "/refused".
        Using run = StartUnit("refused", "wrong")
            Assert.True(WaitFor(Function() Socket(run).State = Icecast.IcecastSocket.ClientState.Disconnected))
            ' The refused output counts as configured but not connected.
            Assert.Equal("0\1", run.Unit.IcecastPackageManagers(0).OutputStatus)
            Assert.Null(Mount("/refused"))
            ' With the right password the next try is accepted.
            Socket(run).Password = Icecast2.SourcePassword
            Assert.True(WaitFor(Function() Mount("/refused") IsNot Nothing))
            ' Once the source is accepted, the status reads 1 connected of 1.
            Assert.Equal("1\1", run.Unit.IcecastPackageManagers(0).OutputStatus)
        End Using
    End Sub
End Class
