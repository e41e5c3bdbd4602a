Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports CleanStreamService
Imports Xunit

''' <summary>
''' Issue 7: units package HLS from their settings, HttpHLS serves it, metadata reaches every
''' packager, and time-shifted manifests follow the licence and their schedules.
''' </summary>
Public Class HlsJoinTests
    Implements IDisposable

    Private ReadOnly hlsDir As String = Path.Combine(Path.GetTempPath(), "cs-hls-" & Guid.NewGuid.ToString("N"))
    Private ReadOnly svc As New TestService()
    Private tone As RtpSender

    ''' <summary>
    ''' Dispose stops the tone sender first, then the service, and deletes the folder last, once the
    ''' service that writes segments and playlists into it has stopped.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        If tone IsNot Nothing Then tone.Dispose()
        svc.StopService()
        If Directory.Exists(hlsDir) Then Directory.Delete(hlsDir, True)
    End Sub

    ''' <summary>
    ''' A unit "Studio" (player 1, RTP input on rtpPort) with its HLS packager 1001 (1 s segments,
    ''' the given encoders) writing to hlsDir, as SaveSettings writes it.
    ''' </summary>
    Private Function UnitXml(rtpPort As Integer, encoders As String, Optional settings As String = "", Optional manifests As String = "") As String
        ' The encoders, settings and manifests strings are spliced unchanged into the Encoders,
        ' Settings and TimeShiftedManifests elements, and empty optional strings give empty
        ' elements. Tests extend the unit with Replace on "</Outputs>" and "</EncoderUnit>". Each
        ' tag occurs once here, so each insertion lands in exactly one place.
        Return "<EncoderUnit><FriendlyName>Studio</FriendlyName><AudioInputMode>RTP</AudioInputMode>" &
            "<AudioInput><FriendlyName>Studio</FriendlyName><Type>RTP</Type><BindAddress>127.0.0.1</BindAddress><MulticastAddress></MulticastAddress><MulticastPort>" & rtpPort & "</MulticastPort></AudioInput>" &
            "<Settings><PlayerID>1</PlayerID><AudioDelay>0</AudioDelay>" & settings & "</Settings>" &
            "<hlsPackageManager><Name>Studio</Name><Id>1001</Id><MediaSegmentDuration>1</MediaSegmentDuration><MediaSegmentCount>10</MediaSegmentCount><Encoders>" & encoders & "</Encoders>" &
            "<Outputs><Output><Type>FILE</Type><Directory>" & hlsDir & "</Directory><Enabled>True</Enabled><FriendlyName>folder</FriendlyName></Output></Outputs>" &
            "<TimeShiftedManifests>" & manifests & "</TimeShiftedManifests></hlsPackageManager></EncoderUnit>"
    End Function

    ''' <summary>
    ''' The MP3 encoder at 128 kbit/s. Its playlist name is the encoder's Name, and the corrections
    ''' test keys a correction by Studio_MP3_128000.
    ''' </summary>
    Private Const Mp3 As String = "<Encoder><CodecProfile>MP3</CodecProfile><Bitrate>128000</Bitrate></Encoder>"

    ''' <summary>A 1 kHz tone to the unit's RTP port at the real rate, until Dispose.</summary>
    Private Sub FeedTone(rtpPort As Integer)
        ' Replaces any earlier sender in the tone field, so a test calls FeedTone once. Dispose
        ' disposes only the last sender.
        tone = New RtpSender(rtpPort, 0.3F, 0.3F)
    End Sub

    ''' <summary>
    ''' Reads &lt;encoder name&gt;.m3u8 from hlsDir. It returns "" both when the file is absent and
    ''' when reading it raises an IOException, so a WaitFor poll just tries again later.
    ''' </summary>
    Private Function Playlist(encoder As HLS.HLSEncoder) As String
        Dim file As String = Path.Combine(hlsDir, encoder.Name & ".m3u8")
        Try
            Return If(IO.File.Exists(file), IO.File.ReadAllText(file), "")
        Catch ex As IOException
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Settings are written before StartService reads them. The unit is loaded with a fresh UDP
    ''' port, and the tone starts only after the unit using that port exists.
    ''' </summary>
    Private Function StartWithUnit(encoders As String) As HLS.HLSPackager
        WriteSettings(AddressOf SetPassword)
        svc.StartService()
        Dim rtpPort = FreeUdpPort()
        Dim unit = LoadUnits(svc, UnitXml(rtpPort, encoders)).Single()
        FeedTone(rtpPort)
        Return unit.HLSPackageManager
    End Function

    ' Job 1: AAC and MP3 segments and playlists in the folder, played by ffprobe from HttpHLS.
    <Fact>
    Public Sub RtpUnitWritesAacAndMp3HlsThatFfprobePlaysFromHttpHls()
        Dim packager = StartWithUnit("<Encoder><CodecProfile>LC</CodecProfile><Bitrate>64000</Bitrate></Encoder>" & Mp3)
        Assert.Equal(2, packager.Encoders.Length)
        For Each encoder In packager.Encoders
            ' Splitting on "#EXTINF:" gives one piece more than there are entries. For example,
            ' three segments give four pieces, so "> 3" waits for at least three segments, for up
            ' to 20 s.
            Assert.True(WaitFor(Function() Playlist(encoder).Split({"#EXTINF:"}, StringSplitOptions.None).Length > 3, 20000), encoder.Name & " has segments")
        Next
        Dim doc As New XmlDocument()
        doc.Load(SettingsPath)
        ' The HTTP HLS port is taken from the Settings.xml the service loaded rather than from a
        ' fixed number.
        Dim hlsPort = CInt(Setting(doc, "HLSwebPort"))
        Dim codecs As New List(Of String)
        For Each encoder In packager.Encoders
            ' ffprobe fetches the playlist and its segments over HTTP from the HLS port. It prints
            ' one codec name per stream with no CSV header (p=0), so a zero exit shows the server
            ' delivered playable media.
            Dim probe As New ProcessStartInfo("ffprobe", "-v error -show_entries stream=codec_name -of csv=p=0 http://127.0.0.1:" & hlsPort & "/" & encoder.Name & ".m3u8") With {
                .UseShellExecute = False, .RedirectStandardOutput = True, .RedirectStandardError = True}
            Using p = Process.Start(probe)
                ' Stdout is read asynchronously before WaitForExit, so a full output pipe cannot
                ' stall ffprobe while the test waits on it.
                Dim output = p.StandardOutput.ReadToEndAsync()
                Assert.True(p.WaitForExit(30000), "ffprobe ends")
                Assert.Equal(0, p.ExitCode)
                codecs.Add(output.Result.Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).First().Trim())
            End Using
        Next
        ' Sorting makes the check independent of the order of the packager's encoders.
        Assert.Equal({"aac", "mp3"}, codecs.OrderBy(Function(c) c).ToArray())
    End Sub

    ' Job 3: TITLE by the TCP control METADATA command, SPLICE by the API and CUE by a Lua script
    ' reach the unit's packager (registered with the Lua engine at load) and show in its playlist.
    <Fact>
    Public Sub MetadataFromTcpApiAndLuaShowsInThePlaylist()
        Dim packager = StartWithUnit(Mp3)
        Dim encoder = packager.Encoders.Single()
        Dim doc As New XmlDocument()
        doc.Load(SettingsPath)
        ' Metadata is sent only once the playlist is live, so each kind has a segment line to
        ' appear on.
        Assert.True(WaitFor(Function() Playlist(encoder).Contains("#EXTINF:"), 20000), "segments come")

        ' TCP control.
        Using control As New TcpClient()
            control.Connect(IPAddress.Loopback, CInt(Setting(doc, "tcpControl")))
            ' The login line and the SET command are each CRLF-terminated on the same connection.
            ' PACKAGER=1001 targets the Id given in UnitXml.
            Dim line = Encoding.ASCII.GetBytes(TcpLogin & vbCrLf & "SET ENCODER_1.METADATA=KEY=TITLE VALUE=Artist - Song PACKAGER=1001" & vbCrLf)
            control.GetStream().Write(line, 0, line.Length)
            ' The title shows after the comma of an #EXTINF line, whose HLS form is duration then
            ' title. The Using block keeps the control connection open while the test waits.
            Assert.True(WaitFor(Function() Playlist(encoder).Contains(",Artist - Song"), 15000), "the title shows")
        End Using

        ' The API, with a client key's token; the event id is new, as the archive remembers fired ones.
        Dim eventId = New Random().Next(10000, 100000000)
        Dim clientid = "hls-" & Guid.NewGuid.ToString("N")
        ' The API user is inserted straight into the service's database with read and write
        ' rights, so /api/token can issue it a token.
        svc.db.GetCollection(Of apiuser)("apiusers").Insert(New apiuser With {.ClientID = clientid, .Secret = "secret", .Read = True, .Write = True})
        Dim webPort = CInt(Setting(doc, "webPort"))
        Dim token = Newtonsoft.Json.Linq.JObject.Parse(SendHttp(webPort, "POST", "/api/token", "clientid=" & clientid & "&secret=secret").Body)("access_token").ToString()
        ' The SPLICE value holds ";" and "=", so it is URL-escaped to travel as a single form
        ' field.
        Assert.Contains("Succesfully", SendHttp(webPort, "POST", "/api/setmetadata", "id=1001&key=SPLICE&value=" & Uri.EscapeDataString("ACTION=OUT;ID=" & eventId & ";IN=3000;DURATION=2000"), token:=token).Body)
        Assert.True(WaitFor(Function() Playlist(encoder).Contains("#EXT-X-DATERANGE:ID=""" & eventId & """"), 15000), "the splice shows: " & Playlist(encoder))

        ' A Lua script, once the splice's break has ended: a new cue-out follows the cue-in.
        Assert.True(WaitFor(Function() Playlist(encoder).Contains("#EXT-X-CUE-IN"), 15000), "the splice's break ends")
        svc.luaEngine.AddScript(New LuaEngine.ScriptState With {.Name = "cue", .FunctionName = "cue", .Script = "function cue() SetMetadata(1001, 'CUE', 'TRUE') end"})
        Assert.True(svc.luaEngine.RunScript("cue"))
        Assert.True(WaitFor(Function()
                                ' Lines are split on LF and any trailing CR is trimmed, so CRLF
                                ' playlists compare the same. The last cue-out, bare or with
                                ' ":duration", must come after the last cue-in. FindLastIndex
                                ' gives -1 when a tag is absent, so a playlist with no new cue-out
                                ' fails.
                                Dim lines = Playlist(encoder).Split({vbLf}, StringSplitOptions.None).Select(Function(l) l.TrimEnd(vbCr(0))).ToList()
                                Return lines.FindLastIndex(Function(l) l = "#EXT-X-CUE-OUT" OrElse l.StartsWith("#EXT-X-CUE-OUT:")) > lines.FindLastIndex(Function(l) l = "#EXT-X-CUE-IN")
                            End Function, 15000), "the cue shows: " & Playlist(encoder))
    End Sub

    ' Issue 22 job 1: an SFTP output that can't connect is logged; the unit loads, writes HLS to its
    ' folder output, and SaveSettings keeps both outputs.
    <Fact>
    Public Sub FailingSftpOutputLeavesTheUnitAndItsFolderOutputRunning()
        ' No password setup is needed here, because this test uses no TCP login.
        WriteSettings()
        svc.StartService()
        Dim rtpPort = FreeUdpPort()
        ' Nothing listens on the freshly chosen TCP port, so the SFTP output cannot connect.
        Dim sftp = "<Output><Type>SFTP</Type><Directory>/hls</Directory><BaseAddress>127.0.0.1</BaseAddress><Username>cs</Username><Password>pw</Password>" &
            "<Port>" & FreePort() & "</Port><Enabled>True</Enabled><FriendlyName>sftp</FriendlyName></Output>"
        ' The SFTP output is inserted after the FILE output, so document order is FILE then SFTP,
        ' which the joined string below expects.
        Dim unit = LoadUnits(svc, UnitXml(rtpPort, Mp3).Replace("</Outputs>", sftp & "</Outputs>")).Single()
        FeedTone(rtpPort)
        Assert.True(WaitFor(Function() Playlist(unit.HLSPackageManager.Encoders.Single()).Contains("#EXTINF:"), 20000), "the folder output has segments")
        svc.SaveSettings()
        Dim saved As New XmlDocument()
        saved.Load(SettingsPath)
        Assert.Equal("FILE SFTP", String.Join(" ", saved.SelectNodes("//hlsPackageManager/Outputs/Output/Type").Cast(Of XmlNode).Select(Function(n) n.InnerText)))
    End Sub

    ''' <summary>
    ''' A manifest with a 60 s offset and one schedule rule whose OffsetSeconds is 120. Its
    ''' LastAppliedSchedule starts empty, and the schedule test expects it to be filled once the
    ''' rule is applied.
    ''' </summary>
    Private Const Manifest As String = "<Manifest><Name>later</Name><OffsetSeconds>60</OffsetSeconds><WindowSize>-1</WindowSize><OffsetCorrectionSeconds>0</OffsetCorrectionSeconds>" &
        "<Schedules><Schedule><Month>1</Month><Week>1</Week><DayOfWeek>0</DayOfWeek><Hour>0</Hour><Minute>0</Minute><OffsetSeconds>120</OffsetSeconds></Schedule></Schedules>" &
        "<LastAppliedSchedule></LastAppliedSchedule><ScheduleTimeZoneId></ScheduleTimeZoneId></Manifest>"

    ' Job 4: the refusing licence removes the time-shifted manifests that LoadSettings loads.
    <Fact>
    Public Sub RefusingLicenceRemovesTimeShiftedManifests()
        WriteSettings()
        svc.StartService()
        ' The licence flag is set in the unit's Settings, so LoadSettings keeps the manifest and
        ' the test below starts from one.
        Dim unit = LoadUnits(svc, UnitXml(FreeUdpPort(), Mp3, "<DelayedManifestLicensed>True</DelayedManifestLicensed>", Manifest)).Single()
        Assert.Single(unit.HLSPackageManager.TimeShiftedManifests)
        ' The enforcement both empties the manifest list and clears the unit's licence flag.
        svc.EnforceDelayedManifestLicence()
        Assert.Empty(unit.HLSPackageManager.TimeShiftedManifests)
        Assert.False(unit.DelayedManifestLicensed)
    End Sub

    ' Job 4: behind the check, the schedule fires on the service's timer, changes the offset and
    ' is saved to Settings.xml.
    <Fact>
    Public Sub ScheduleFiresOnTheTimerAndIsSaved()
        WriteSettings()
        svc.StartService()
        Dim unit = LoadUnits(svc, UnitXml(FreeUdpPort(), Mp3, "<DelayedManifestLicensed>True</DelayedManifestLicensed>", Manifest)).Single()
        Dim tsm = unit.HLSPackageManager.TimeShiftedManifests.Single()
        Assert.Equal(60, tsm.Offset.TotalSeconds)
        ' A 100 ms interval makes the service's schedule check run soon enough for WaitFor's
        ' default wait.
        svc.DelayedManifestTimer.Interval = 100
        Assert.True(WaitFor(Function() tsm.Offset.TotalSeconds = 120), "the schedule fires")
        ' Settings.xml is polled, and a load that fails while the file is being rewritten counts
        ' as "not yet". The saved manifest must show the new offset 120 and a non-empty
        ' LastAppliedSchedule.
        Assert.True(WaitFor(Function()
                                Try
                                    Dim d As New XmlDocument()
                                    d.Load(SettingsPath)
                                    Dim saved = d.SelectSingleNode("//TimeShiftedManifests/Manifest[Name='later']")
                                    Return saved IsNot Nothing AndAlso saved.SelectSingleNode("OffsetSeconds").InnerText = "120" AndAlso saved.SelectSingleNode("LastAppliedSchedule").InnerText <> ""
                                Catch ex As Exception
                                    Return False
                                End Try
                            End Function), "the new offset is saved")
    End Sub
    ' Every packager of a unit (HLS, RTMP, Icecast) is in the Lua engine while the unit is there.
    <Fact>
    Public Sub UnitPackagersJoinTheLuaEngineAndLeaveWithTheUnit()
        Dim doc = WriteSettings()
        svc.StartService()
        ' One RTMP packager (Id 71) and one Icecast packager (Id 72) are added beside the HLS
        ' packager 1001.
        Dim unit = LoadUnits(svc, UnitXml(FreeUdpPort(), Mp3).Replace("</EncoderUnit>",
            "<rtmpPackageManagers><rtmpPackageManager><Name>rtmp</Name><Id>71</Id><CodecProfile>LC</CodecProfile><Bitrate>64000</Bitrate></rtmpPackageManager></rtmpPackageManagers>" &
            "<icecastPackageManagers><icecastPackageManager><Name>ice</Name><Id>72</Id><CodecProfile>MP3</CodecProfile><Bitrate>128000</Bitrate></icecastPackageManager></icecastPackageManagers></EncoderUnit>")).Single()
        ' Sorting the ids makes the check independent of the engine's registration order.
        Assert.Equal({71, 72, 1001}, svc.luaEngine.GetPackagers().Select(Function(p) p.Id).OrderBy(Function(i) i).ToArray())
        ' Deleting the unit through the admin web route must also remove all three of its
        ' packagers from the Lua engine.
        Dim answer = SendHttp(CInt(Setting(doc, "webPort")), "POST", "/deleteencoderunit", "guid=" & unit.EncoderUnitGuid.ToString, AdminSession(svc))
        Assert.Equal(200, answer.Status)
        Assert.Empty(svc.luaEngine.GetPackagers())
    End Sub

    ' The settings page's routes add, update and remove a licensed unit's time-shifted manifest
    ' through ParseSchedules, ParseEncoderCorrections and ParseScheduleTimeZone.
    <Fact>
    Public Sub TimeShiftRoutesParseSchedulesAndNeedTheLicence()
        Dim doc = WriteSettings()
        svc.StartService()
        Dim unit = LoadUnits(svc, UnitXml(FreeUdpPort(), Mp3, "<DelayedManifestLicensed>True</DelayedManifestLicensed>")).Single()
        Dim sid = AdminSession(svc)
        ' Every post carries the unit's encoderGuid ahead of the route's own form fields, with the
        ' same admin session.
        Dim post = Function(path As String, form As String) SendHttp(CInt(Setting(doc, "webPort")), "POST", path, "encoderGuid=" & unit.EncoderUnitGuid.ToString & "&" & form, sid)
        Dim schedules = Uri.EscapeDataString("[{""month"":3,""week"":5,""dayofweek"":0,""hour"":2,""minute"":0,""offsetseconds"":3600}]")
        ' encoderCorrections is a JSON map from encoder name to seconds. The schedules JSON uses
        ' lower-case keys that map to the rule's fields.
        Assert.Equal("Added", post("/addtimeshiftedmanifest", "name=east&offsetSeconds=10800&encoderCorrections=" & Uri.EscapeDataString("{""Studio_MP3_128000"":1.5}") & "&schedules=" & schedules).Body)
        Dim tsm = unit.HLSPackageManager.TimeShiftedManifests.Single()
        Assert.Equal(1.5, tsm.EncoderCorrectionsSeconds("Studio_MP3_128000"))
        Assert.Equal(3600, tsm.Schedules.Single().OffsetSeconds)

        ' Month 13 is refused with status 400. The message numbers the rule from 1.
        Dim bad = post("/updatetimeshiftedmanifest", "name=east&schedules=" & Uri.EscapeDataString("[{""month"":13,""week"":1,""dayofweek"":0,""hour"":0,""minute"":0,""offsetseconds"":0}]"))
        Assert.Equal(400, bad.Status)
        Assert.StartsWith("Schedule rule 1:", bad.Body)
        Assert.Equal(400, post("/updatetimeshiftedmanifest", "name=east&scheduleTimeZone=Nowhere/Atlantis").Status)
        ' Both refused updates left the stored schedule unchanged, still at 3600 s.
        Assert.Equal(3600, tsm.Schedules.Single().OffsetSeconds)
        ' An update with only offsetSeconds changes the offset, here from 10800 s to 7200 s.
        Assert.Equal("Updated", post("/updatetimeshiftedmanifest", "name=east&offsetSeconds=7200").Body)
        Assert.Equal(7200, tsm.Offset.TotalSeconds)
        Assert.Equal("Removed", post("/removetimeshiftedmanifest", "name=east").Body)
        Assert.Empty(unit.HLSPackageManager.TimeShiftedManifests)

        unit.DelayedManifestLicensed = False
        ' With the flag off, the add route answers with the refusal text in the body. The status
        ' code is not checked.
        Assert.Equal("Time-shifted manifests are not licensed for this unit", post("/addtimeshiftedmanifest", "name=east&offsetSeconds=60").Body)
    End Sub
End Class
