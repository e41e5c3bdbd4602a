Imports System.IO
Imports System.Threading
Imports CleanStreamService
Imports Xunit

''' <summary>
''' Issue 6: an encoder unit takes RTP audio through its delay and the processor; channel mixing,
''' Reconfigure and the two MP3 web encoders. The units load behind the licence check through
''' LoadPlayerSettings in a started service.
''' </summary>
Public Class EncoderUnitAudioTests

    ''' <summary>
    ''' These are the keys Reconfigure takes for an RTP input. The refusal test removes or spoils
    ''' one key at a time.
    ''' </summary>
    Private Shared Function RtpSettings(port As Integer) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {
            {"bindaddress", "127.0.0.1"}, {"multicastaddress", "239.192.0.32"}, {"multicastport", port.ToString}}
    End Function

    ''' <summary>
    ''' An EncoderUnit node as SaveSettings writes it: RTP input on 127.0.0.1:port.
    ''' </summary>
    Private Shared Function UnitXml(id As Integer, name As String, port As Integer, delayMs As Integer, Optional processor As Boolean = False, Optional extra As String = "") As String
        ' AudioDelay is in milliseconds and the meters span MinDb -50 to MaxDb 0, which matches
        ' the -50 that silence shows in the tests. extra goes after Settings, inside the unit
        ' node.
        Return "<EncoderUnit><FriendlyName>" & name & "</FriendlyName><AudioInputMode>RTP</AudioInputMode><AudioInput><Type>RTP</Type>" &
            "<ChannelMixMode>None</ChannelMixMode><BindAddress>127.0.0.1</BindAddress><MulticastAddress>239.192.0.32</MulticastAddress><MulticastPort>" & port & "</MulticastPort></AudioInput>" &
            "<Settings><PlayerID>" & id & "</PlayerID><AudioDelay>" & delayMs & "</AudioDelay><MinDb>-50</MinDb><MaxDb>0</MaxDb>" &
            "<Processing><Enabled>" & processor & "</Enabled><Licence></Licence><Bypass>False</Bypass></Processing></Settings>" & extra & "</EncoderUnit>"
    End Function

    Private Shared Function StartService() As TestService
        ' The settings file is written with no edits before the service starts.
        WriteSettings()
        Dim svc As New TestService()
        svc.StartService()
        Return svc
    End Function

    Private Shared Function Levels(eu As EncoderUnit) As String
        ' Shows the input meters, then the output meters after the delay, for example "-6/-12 ->
        ' -6/-12".
        Return eu.inLeftDB & "/" & eu.inRightDB & " -> " & eu.outLeftDB & "/" & eu.outRightDB
    End Function

    <Fact>
    Public Sub RtpAudioComesOutDelayedWithLevelsAndPacketCounts()
        Dim port = FreeUdpPort()
        Dim svc = StartService()
        ' The sender starts silent; its Left and Right amplitudes can be changed while it is
        ' sending.
        Using sender As New RtpSender(port, 0, 0)
            Try
                Dim eu = LoadUnits(svc, UnitXml(1, "Audio Test", port, 1000)).Single()
                Assert.True(WaitFor(Function() eu.RTPPacketsPerSecond > 150), "packets/s " & eu.RTPPacketsPerSecond)
                Assert.Equal("127.0.0.1", eu.RTPSourceAddress)
                ' Waiting past the 1000 ms AudioDelay lets the output meters catch up with the
                ' silence that came in first.
                Thread.Sleep(1200)
                Assert.Equal("-50/-50 -> -50/-50", Levels(eu))
                ' A tone of -6 dB left and -12 dB right: the input meters show it at once, the
                ' output meters AudioDelay later.
                sender.Left = 0.5F : sender.Right = 0.25F
                ' Amplitudes of 0.5 and 0.25 read as -6 dB and -12 dB: 20·log10(0.5) ≈ -6.02 and
                ' 20·log10(0.25) ≈ -12.04.
                Dim clock = Stopwatch.StartNew()
                Assert.True(WaitFor(Function() eu.inLeftDB = -6, 3000), Levels(eu))
                Dim tIn = clock.ElapsedMilliseconds
                ' Just after the input meter moved, the output still shows silence, because the
                ' tone is still in the delay.
                Assert.Equal(-50, eu.outLeftDB)
                Assert.True(WaitFor(Function() eu.outLeftDB = -6, 3000), Levels(eu))
                Dim tOut = clock.ElapsedMilliseconds
                ' The gap between the two meters should be the 1000 ms AudioDelay, give or take
                ' polling and meter update time.
                Assert.InRange(tOut - tIn, 700, 1400)
                Assert.Equal("-6/-12 -> -6/-12", Levels(eu))
                sender.Left = 0 : sender.Right = 0
                Assert.True(WaitFor(Function() Levels(eu) = "-50/-50 -> -50/-50", 3000), Levels(eu))
                Assert.InRange(eu.RTPPacketsPerSecond, 150, 250)
                Dim bytes = eu.RTPBytesReceived
                ' The byte count keeps rising while the sender runs, so it counts live traffic and
                ' is not a figure frozen at start.
                Assert.True(WaitFor(Function() eu.RTPBytesReceived > bytes, 1000))
            Finally
                svc.StopService()
            End Try
        End Using
    End Sub

    ' Issue 20 job 1: L16 mono as ffmpeg sends it, a dynamic payload type in packets of
    ' alternating length; the -18 dB tone reaches both channels.
    <Fact>
    Public Sub L16MonoFromFfmpegIsDecoded()
        Dim port = FreeUdpPort()
        Dim svc = StartService()
        ' ffmpeg sends a 440 Hz sine at 48 kHz as mono big-endian 16-bit PCM over RTP in real
        ' time. The lavfi sine source has an amplitude of 1/8, which is 20·log10(0.125) ≈ -18 dB.
        Dim ffmpeg = Process.Start(New ProcessStartInfo("ffmpeg", "-v error -re -f lavfi -i sine=f=440:sample_rate=48000 -ac 1 -c:a pcm_s16be -f rtp rtp://127.0.0.1:" & port) With {
            .UseShellExecute = False, .RedirectStandardOutput = True})
        Try
            Dim eu = LoadUnits(svc, UnitXml(1, "Audio Test", port, 0)).Single()
            ' Both channels at -18 dB shows that the mono stream is copied to left and right; the
            ' 10 s allow for ffmpeg to start up.
            Assert.True(WaitFor(Function() Levels(eu) = "-18/-18 -> -18/-18", 10000), Levels(eu))
        Finally
            ' The lavfi sine source is given no duration, so ffmpeg is killed rather than waited
            ' for.
            ffmpeg.Kill()
            svc.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub ProcessorPassesAudioAndBypassPresetLatencyActOnIt()
        File.Delete(Path.Combine(BaseDir, "PresetEncoder_1.sts"))
        Directory.CreateDirectory(Path.Combine(BaseDir, "presets"))
        ' This preset file is the one the unit is told to select later. Its parameter 9100, 0 is
        ' read back through GetParameter to tell whether the preset was loaded.
        File.WriteAllText(Path.Combine(BaseDir, "presets", "AudioTest.sts"), "[Stereo Tool stand-in preset]" & vbLf & "9100 0 loaded" & vbLf)
        Dim port = FreeUdpPort()
        Dim svc = StartService()
        Dim eu As EncoderUnit = Nothing
        Using sender As New RtpSender(port, 0.5F, 0.25F)
            Try
                ' Two units are loaded: the first has the processor and an Icecast packager, the
                ' second has neither, so the two processor latencies can be compared.
                Dim units = LoadUnits(svc, UnitXml(1, "Audio Test", port, 0, True, "<icecastPackageManagers><icecastPackageManager><Name>ice</Name><Id>1</Id></icecastPackageManager></icecastPackageManagers>") &
                                           UnitXml(2, "Other", FreeUdpPort(), 0))
                eu = units(0)
                Dim ice = eu.IcecastPackageManagers.Single()
                Dim messages As New List(Of String)
                ' The list is locked because BroadcastMessage may be raised on another thread
                ' while the test reads it.
                AddHandler eu.BroadcastMessage, Sub(m)
                                                    SyncLock messages
                                                        messages.Add(m)
                                                    End SyncLock
                                                End Sub
                Assert.NotNull(eu.StereoTool)
                Assert.True(WaitFor(Function() Levels(eu) = "-6/-12 -> -6/-12", 10000), Levels(eu))
                ' The processed audio feeds the stream packagers.
                Assert.True(WaitFor(Function() ice.outLeftDB = -6 AndAlso ice.outRightDB = -12, 3000), ice.outLeftDB & "/" & ice.outRightDB)

                ' The Lua engine asks by unit name through IAudioDevice: 50 ms at 48 kHz, and 0 for
                ' a unit without processor.
                Assert.Equal(2400, svc.luaEngine.GetProcessorLatency("Audio Test"))
                Assert.Equal(0, svc.luaEngine.GetProcessorLatency("Other"))

                ' Bypassed, the preset is not loaded and audio still passes; the change is broadcast.
                eu.ProcessorBypassed = "True"
                Assert.Equal("True", eu.ProcessorBypassed)
                Assert.Contains(messages, Function(m) m.Contains("""bypass"": ""True"""))
                eu.PresetSelected = "AudioTest"
                ' Nothing from GetParameter means the preset's value never reached the processor.
                Assert.Null(eu.StereoTool.stereotool.GetParameter(Of String)(9100, 0))
                ' A pause lets the meters update after bypass was switched on, so any break in the
                ' audio would show in the levels.
                Thread.Sleep(300)
                Assert.Equal("-6/-12 -> -6/-12", Levels(eu))

                eu.ProcessorBypassed = "False"
                Assert.Equal("False", eu.ProcessorBypassed)
                eu.PresetSelected = "AudioTest"
                ' With bypass off, the same selection loads the file. The earlier Nothing
                ' therefore came from bypass, not from a bad preset.
                Assert.Equal("loaded", eu.StereoTool.stereotool.GetParameter(Of String)(9100, 0))

                ' Switched off, the unit reopens its input without the processor, web encoders too.
                eu.ProcessorEnabled = False
                ' Bytes arriving again show that the input was reopened after the processor was
                ' switched off.
                Assert.True(WaitFor(Function() eu.RTPBytesReceived > 0, 3000))
                Assert.True(eu.predelayencoder IsNot Nothing AndAlso eu.postdelayencoder IsNot Nothing)
            Finally
                ' Stopping the service stops the unit, and after that its StereoTool must be
                ' Nothing.
                svc.StopService()
            End Try
            ' A stopped unit lets its processor go.
            Assert.Null(eu.StereoTool)
        End Using
    End Sub

    <Fact>
    Public Sub ChannelMixModesChangeChannelsAsNamed()
        Dim port = FreeUdpPort()
        ' -6 dB left, -20 dB right; a mono sum peaks at 0.3 (-10 dB).
        Dim svc = StartService()
        Using sender As New RtpSender(port, 0.5F, 0.1F)
            Try
                Dim eu = LoadUnits(svc, UnitXml(1, "Audio Test", port, 0)).Single()
                ' MonoLeft and MonoRight copy one channel to both. MonoSum takes half of each,
                ' (0.5+0.1)/2 = 0.3, about -10.5 dB, which the meters show as -10. SwapLR
                ' exchanges the channels, and None and Stereo leave them as sent.
                Dim expected As New Dictionary(Of ccsAsio.ChannelMixMode, String) From {
                    {ccsAsio.ChannelMixMode.None, "-6/-20 -> -6/-20"},
                    {ccsAsio.ChannelMixMode.MonoLeft, "-6/-6 -> -6/-6"},
                    {ccsAsio.ChannelMixMode.MonoRight, "-20/-20 -> -20/-20"},
                    {ccsAsio.ChannelMixMode.MonoSum, "-10/-10 -> -10/-10"},
                    {ccsAsio.ChannelMixMode.SwapLR, "-20/-6 -> -20/-6"},
                    {ccsAsio.ChannelMixMode.Stereo, "-6/-20 -> -6/-20"}}
                For Each pair In expected
                    eu.ChannelMixMode = pair.Key
                    ' The first mode gets 10 s because that time also covers the input starting
                    ' up. Each later switch gets 3 s to show on both meters.
                    Assert.True(WaitFor(Function() Levels(eu) = pair.Value, If(pair.Key = ccsAsio.ChannelMixMode.None, 10000, 3000)), pair.Key.ToString & ": " & Levels(eu))
                Next
            Finally
                svc.StopService()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ReconfigureMovesToAnotherRtpSourceAndRefusesBadConfigurations()
        Dim portA = FreeUdpPort(), portB = FreeUdpPort()
        Dim svc = StartService()
        Using senderA As New RtpSender(portA, 0.5F, 0), senderB As New RtpSender(portB, 0, 0.5F)
            Try
                Dim eu = LoadUnits(svc, UnitXml(1, "Audio Test", portA, 0)).Single()
                ' Sender A is heard only on the left and sender B only on the right, so the meters
                ' show which source the unit is listening to.
                Assert.True(WaitFor(Function() Levels(eu) = "-6/-50 -> -6/-50", 10000), Levels(eu))
                ' Reconfigure gives an empty string on success and an error text otherwise.
                Assert.Equal("", eu.Reconfigure(AudioInputInterface.WaveInputMode.RTP, RtpSettings(portB)))
                Assert.True(WaitFor(Function() Levels(eu) = "-50/-6 -> -50/-6", 5000), Levels(eu))
                Assert.True(WaitFor(Function() eu.RTPPacketsPerSecond > 150), "packets/s " & eu.RTPPacketsPerSecond)

                ' Each refused change leaves the unit on source B.
                Dim bad As New List(Of Dictionary(Of String, String)) From {Nothing, RtpSettings(portA), RtpSettings(portA), RtpSettings(portA), RtpSettings(portA), RtpSettings(portA)}
                bad(1).Remove("multicastport")
                bad(2)("multicastaddress") = "127.0.0.1"
                bad(3)("multicastport") = "80"
                bad(4)("bindaddress") = "localhost"
                bad(5)("channelmixmode") = "Wide"
                For Each settings In bad
                    Assert.NotEqual("", eu.Reconfigure(AudioInputInterface.WaveInputMode.RTP, settings))
                Next
                ' The stored input settings still hold source B's port, so a refused call changed
                ' nothing, not even the saved values.
                Assert.Equal(portB.ToString, eu.AudioInputSettings("multicastport"))
                Dim bytes = eu.RTPBytesReceived
                Assert.True(WaitFor(Function() eu.RTPBytesReceived > bytes, 1000))
                Assert.Equal("-50/-6 -> -50/-6", Levels(eu))
            Finally
                svc.StopService()
            End Try
        End Using
    End Sub

    ' Issue 32 find 11: a unit without HLS packager (stopped) saved after another leaves that
    ' unit's Icecast packager where it was.
    <Fact>
    Public Sub SaveBesideAStoppedUnitKeepsTheOtherUnitsPackagers()
        Dim svc = StartService()
        Try
            ' Only the first unit has an Icecast packager.
            Dim units = LoadUnits(svc, UnitXml(1, "First", FreeUdpPort(), 0, extra:="<icecastPackageManagers><icecastPackageManager><Name>ice</Name><Id>1</Id></icecastPackageManager></icecastPackageManagers>") &
                                       UnitXml(2, "Second", FreeUdpPort(), 0))
            ' Once stopped, the second unit has no HLS packager when the settings are saved.
            units(1).StopEncoderUnit()
            svc.SaveSettings()
            Dim saved As New Xml.XmlDocument()
            saved.Load(SettingsPath)
            ' EncoderUnit[1] is the first unit in document order. The ?. turns a missing node into
            ' a mismatch against "ice" rather than a NullReferenceException.
            Assert.Equal("ice", saved.SelectSingleNode("//Cleanstream/EncoderUnit[1]/icecastPackageManagers/icecastPackageManager/Name")?.InnerText)
            ' The stopped second unit must not have picked up the first unit's packager.
            Assert.Null(saved.SelectSingleNode("//Cleanstream/EncoderUnit[2]/icecastPackageManagers/icecastPackageManager"))
        Finally
            svc.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub PreAndPostDelayWebEncodersProduceMp3ThatDecodes()
        Dim port = FreeUdpPort()
        Dim svc = StartService()
        Dim pre As New MemoryStream(), post As New MemoryStream()
        Using sender As New RtpSender(port, 0, 0)
            Try
                Dim eu = LoadUnits(svc, UnitXml(1, "Audio Test", port, 1000)).Single()
                eu.predelayencoder.AddStream(pre)
                eu.postdelayencoder.AddStream(post)
                ' 1.5 s of silence comes first, so the tone starts well inside each decoded stream
                ' and FindIndex finds it after index 0.
                Thread.Sleep(1500)
                sender.Left = 0.5F : sender.Right = 0.5F
                ' 3.5 s covers the 1000 ms delay and still leaves tone in the post-delay stream.
                Thread.Sleep(3500)
            Finally
                svc.StopService()
            End Try
            Assert.True(pre.Length > 0 AndAlso post.Length > 0, pre.Length & "/" & post.Length)
            ' The tone starts AudioDelay later in the post-delay MP3.
            Dim preStart = Array.FindIndex(DecodeMp3(pre.ToArray()), Function(s) Math.Abs(CInt(s)) > 8000)
            ' 8000 is below the half-scale tone's peak of about 16384, so the first sample above
            ' it marks the tone's start rather than encoder noise.
            Dim postStart = Array.FindIndex(DecodeMp3(post.ToArray()), Function(s) Math.Abs(CInt(s)) > 8000)
            Assert.True(preStart > 0 AndAlso postStart > 0, preStart & "/" & postStart)
            ' The range allows about 300 ms either side of the 1000 ms AudioDelay.
            Assert.InRange((postStart - preStart) / 48, 700, 1300)
        End Using
    End Sub

End Class
