Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports CleanStreamService
Imports Xunit

''' <summary>
''' Issue 6: an encoder unit takes RTP audio through its delay and the processor; channel mixing,
''' Reconfigure and the two MP3 web encoders. The licence stand-in refuses, so LoadPlayerSettings
''' loads no unit: the tests build the unit as CreateEncoderUnit does behind the check and start
''' it with StartLoad.
''' </summary>
Public Class EncoderUnitAudioTests

    ''' <summary>
    ''' Sends 48 kHz stereo L24 RTP (dynamic payload type 96, 5 ms packets) to 127.0.0.1:port at
    ''' the real rate: a 1 kHz sine whose peak on each channel is Left and Right.
    ''' </summary>
    Private NotInheritable Class RtpSender
        Implements IDisposable
        Public Left As Single, Right As Single
        Private ReadOnly client As New UdpClient()
        Private ReadOnly target As IPEndPoint
        Private ReadOnly worker As Thread
        Private running As Boolean = True

        Public Sub New(port As Integer, left As Single, right As Single)
            Me.Left = left
            Me.Right = right
            target = New IPEndPoint(IPAddress.Loopback, port)
            worker = New Thread(AddressOf Run) With {.IsBackground = True}
            worker.Start()
        End Sub

        Private Shared Sub Put24(packet() As Byte, at As Integer, value As Double)
            Dim v As Integer = CInt(Math.Round(value * 8388607))
            packet(at) = CByte((v >> 16) And &HFF) : packet(at + 1) = CByte((v >> 8) And &HFF) : packet(at + 2) = CByte(v And &HFF)
        End Sub

        Private Sub Run()
            Const frames As Integer = 240
            Dim packet(12 + frames * 6 - 1) As Byte
            packet(0) = &H80 : packet(1) = 96 : packet(8) = &H12 : packet(11) = &H34
            Dim clock = Stopwatch.StartNew()
            Dim n As Long = 0
            While running
                Dim ts As Long = n * frames
                packet(2) = CByte((n >> 8) And &HFF) : packet(3) = CByte(n And &HFF)
                For b = 0 To 3
                    packet(4 + b) = CByte((ts >> (24 - 8 * b)) And &HFF)
                Next
                For f = 0 To frames - 1
                    Dim s As Double = Math.Sin(2 * Math.PI * 1000 * ((ts + f) Mod 48) / 48000)
                    Put24(packet, 12 + f * 6, s * Left)
                    Put24(packet, 15 + f * 6, s * Right)
                Next
                ' Unconnected, so a port nobody listens on yet refuses nothing.
                client.Send(packet, packet.Length, target)
                n += 1
                Dim wait As Long = n * 5 - clock.ElapsedMilliseconds
                If wait > 0 Then Thread.Sleep(CInt(wait))
            End While
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            running = False
            worker.Join(1000)
            client.Close()
        End Sub
    End Class

    Private Shared Function FreeUdpPort() As Integer
        Using probe As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Return CType(probe.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

    Private Shared Function RtpSettings(port As Integer) As Dictionary(Of String, String)
        Return New Dictionary(Of String, String) From {
            {"bindaddress", "127.0.0.1"}, {"multicastaddress", "239.192.0.32"}, {"multicastport", port.ToString}}
    End Function

    ''' <summary>
    ''' A unit with RTP input as CreateEncoderUnit makes it from Settings.xml, started.
    ''' </summary>
    Private Shared Function StartRtpUnit(port As Integer, delayMs As Integer, Optional processor As Boolean = False, Optional ice As IcecastBufferPackager = Nothing) As EncoderUnit
        Dim eu As New EncoderUnit(New EncoderUnitSettings(), log4net.LogManager.GetLogger("EncoderUnitAudioTests"), New List(Of PlayerLameClass), 1, New EmailSettings()) With {
            .EncoderUnitGuid = Guid.NewGuid, .EncoderUnitName = "Audio Test", .defaultEncodingRate = 128,
            .AudioInputMode = AudioInputInterface.WaveInputMode.RTP, .WaveOutMode = EncoderUnit.WaveOutputMode.RTP,
            .AudioInput = New AudioInputRTP(), .AudioInputSettings = RtpSettings(port),
            .AudioDelay = delayMs, .MinDb = -50, .MaxDb = 0, ._processorEnabled = processor, .stereotoolLicence = ""}
        If ice IsNot Nothing Then eu.AddIcecastPackager(ice)
        eu.StartLoad()
        Return eu
    End Function

    Private Shared Function Levels(eu As EncoderUnit) As String
        Return eu.inLeftDB & "/" & eu.inRightDB & " -> " & eu.outLeftDB & "/" & eu.outRightDB
    End Function

    <Fact>
    Public Sub RtpAudioComesOutDelayedWithLevelsAndPacketCounts()
        Dim port = FreeUdpPort()
        Using sender As New RtpSender(port, 0, 0)
            Dim eu = StartRtpUnit(port, 1000)
            Try
                Assert.True(WaitFor(Function() eu.RTPPacketsPerSecond > 150), "packets/s " & eu.RTPPacketsPerSecond)
                Assert.Equal("127.0.0.1", eu.RTPSourceAddress)
                Thread.Sleep(1200)
                Assert.Equal("-50/-50 -> -50/-50", Levels(eu))
                ' A tone of -6 dB left and -12 dB right: the input meters show it at once, the
                ' output meters AudioDelay later.
                sender.Left = 0.5F : sender.Right = 0.25F
                Dim clock = Stopwatch.StartNew()
                Assert.True(WaitFor(Function() eu.inLeftDB = -6, 3000), Levels(eu))
                Dim tIn = clock.ElapsedMilliseconds
                Assert.Equal(-50, eu.outLeftDB)
                Assert.True(WaitFor(Function() eu.outLeftDB = -6, 3000), Levels(eu))
                Dim tOut = clock.ElapsedMilliseconds
                Assert.InRange(tOut - tIn, 700, 1400)
                Assert.Equal("-6/-12 -> -6/-12", Levels(eu))
                sender.Left = 0 : sender.Right = 0
                Assert.True(WaitFor(Function() Levels(eu) = "-50/-50 -> -50/-50", 3000), Levels(eu))
                Assert.InRange(eu.RTPPacketsPerSecond, 150, 250)
                Dim bytes = eu.RTPBytesReceived
                Assert.True(WaitFor(Function() eu.RTPBytesReceived > bytes, 1000))
            Finally
                eu.StopEncoderUnit()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ProcessorPassesAudioAndBypassPresetLatencyActOnIt()
        File.Delete(Path.Combine(BaseDir, "PresetEncoder_1.sts"))
        Directory.CreateDirectory(Path.Combine(BaseDir, "presets"))
        File.WriteAllText(Path.Combine(BaseDir, "presets", "AudioTest.sts"), "[Stereo Tool stand-in preset]" & vbLf & "9100 0 loaded" & vbLf)
        Dim port = FreeUdpPort()
        Using sender As New RtpSender(port, 0.5F, 0.25F)
            Dim ice As New IcecastBufferPackager(New icecastSettings With {.Id = 1}, New NAudio.Wave.WaveFormat(48000, 16, 2))
            Dim eu = StartRtpUnit(port, 0, processor:=True, ice:=ice)
            Dim messages As New List(Of String)
            AddHandler eu.BroadcastMessage, Sub(m)
                                                SyncLock messages
                                                    messages.Add(m)
                                                End SyncLock
                                            End Sub
            Try
                Assert.NotNull(eu.StereoTool)
                Assert.True(WaitFor(Function() Levels(eu) = "-6/-12 -> -6/-12", 5000), Levels(eu))
                ' The processed audio feeds the stream packagers.
                Assert.True(WaitFor(Function() ice.outLeftDB = -6 AndAlso ice.outRightDB = -12, 3000), ice.outLeftDB & "/" & ice.outRightDB)

                ' The Lua engine asks by unit name through IAudioDevice: 50 ms at 48 kHz, and 0 for
                ' a unit without processor.
                Dim engine As New LuaEngine.Engine()
                Dim other As New EncoderUnit(New EncoderUnitSettings(), eu.logger, New List(Of PlayerLameClass), 2, New EmailSettings()) With {.EncoderUnitName = "Other"}
                engine.AddEncoder(eu)
                engine.AddEncoder(other)
                Assert.Equal(2400, engine.GetProcessorLatency("Audio Test"))
                Assert.Equal(0, engine.GetProcessorLatency("Other"))

                ' Bypassed, the preset is not loaded and audio still passes; the change is broadcast.
                eu.ProcessorBypassed = "True"
                Assert.Equal("True", eu.ProcessorBypassed)
                Assert.Contains(messages, Function(m) m.Contains("""bypass"": ""True"""))
                eu.PresetSelected = "AudioTest"
                Assert.Null(eu.StereoTool.stereotool.GetParameter(Of String)(9100, 0))
                Thread.Sleep(300)
                Assert.Equal("-6/-12 -> -6/-12", Levels(eu))

                eu.ProcessorBypassed = "False"
                Assert.Equal("False", eu.ProcessorBypassed)
                eu.PresetSelected = "AudioTest"
                Assert.Equal("loaded", eu.StereoTool.stereotool.GetParameter(Of String)(9100, 0))

                ' Switched off, the unit reopens its input without the processor, web encoders too.
                eu.ProcessorEnabled = False
                Assert.True(WaitFor(Function() eu.RTPBytesReceived > 0, 3000))
                Assert.True(eu.predelayencoder IsNot Nothing AndAlso eu.postdelayencoder IsNot Nothing)
            Finally
                eu.StopEncoderUnit()
            End Try
            ' A stopped unit lets its processor go.
            Assert.Null(eu.StereoTool)
        End Using
    End Sub

    <Fact>
    Public Sub ChannelMixModesChangeChannelsAsNamed()
        Dim port = FreeUdpPort()
        ' -6 dB left, -20 dB right; a mono sum peaks at 0.3 (-10 dB).
        Using sender As New RtpSender(port, 0.5F, 0.1F)
            Dim eu = StartRtpUnit(port, 0)
            Try
                Dim expected As New Dictionary(Of ccsAsio.ChannelMixMode, String) From {
                    {ccsAsio.ChannelMixMode.None, "-6/-20 -> -6/-20"},
                    {ccsAsio.ChannelMixMode.MonoLeft, "-6/-6 -> -6/-6"},
                    {ccsAsio.ChannelMixMode.MonoRight, "-20/-20 -> -20/-20"},
                    {ccsAsio.ChannelMixMode.MonoSum, "-10/-10 -> -10/-10"},
                    {ccsAsio.ChannelMixMode.SwapLR, "-20/-6 -> -20/-6"},
                    {ccsAsio.ChannelMixMode.Stereo, "-6/-20 -> -6/-20"}}
                For Each pair In expected
                    eu.ChannelMixMode = pair.Key
                    Assert.True(WaitFor(Function() Levels(eu) = pair.Value, 3000), pair.Key.ToString & ": " & Levels(eu))
                Next
            Finally
                eu.StopEncoderUnit()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub ReconfigureMovesToAnotherRtpSourceAndRefusesBadConfigurations()
        Dim portA = FreeUdpPort(), portB = FreeUdpPort()
        Using senderA As New RtpSender(portA, 0.5F, 0), senderB As New RtpSender(portB, 0, 0.5F)
            Dim eu = StartRtpUnit(portA, 0)
            Try
                Assert.True(WaitFor(Function() Levels(eu) = "-6/-50 -> -6/-50", 5000), Levels(eu))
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
                Assert.Equal(portB.ToString, eu.AudioInputSettings("multicastport"))
                Dim bytes = eu.RTPBytesReceived
                Assert.True(WaitFor(Function() eu.RTPBytesReceived > bytes, 1000))
                Assert.Equal("-50/-6 -> -50/-6", Levels(eu))
            Finally
                eu.StopEncoderUnit()
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Mono 16-bit PCM of an MP3 through ffmpeg.
    ''' </summary>
    Private Shared Function DecodeMp3(mp3() As Byte) As Short()
        Dim file As String = Path.GetTempFileName()
        IO.File.WriteAllBytes(file, mp3)
        Try
            Dim info As New ProcessStartInfo("ffmpeg", "-v error -f mp3 -i """ & file & """ -f s16le -ac 1 -ar 48000 -") With {
                .UseShellExecute = False, .RedirectStandardOutput = True}
            Using p = Process.Start(info), pcm As New MemoryStream()
                p.StandardOutput.BaseStream.CopyTo(pcm)
                Assert.True(p.WaitForExit(10000))
                Assert.Equal(0, p.ExitCode)
                Dim samples(CInt(pcm.Length \ 2) - 1) As Short
                Buffer.BlockCopy(pcm.ToArray(), 0, samples, 0, samples.Length * 2)
                Return samples
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Function

    <Fact>
    Public Sub PreAndPostDelayWebEncodersProduceMp3ThatDecodes()
        Dim port = FreeUdpPort()
        Using sender As New RtpSender(port, 0, 0)
            Dim eu = StartRtpUnit(port, 1000)
            Dim pre As New MemoryStream(), post As New MemoryStream()
            eu.predelayencoder.AddStream(pre)
            eu.postdelayencoder.AddStream(post)
            Try
                Thread.Sleep(1500)
                sender.Left = 0.5F : sender.Right = 0.5F
                Thread.Sleep(3500)
            Finally
                eu.StopEncoderUnit()
            End Try
            Assert.True(pre.Length > 0 AndAlso post.Length > 0, pre.Length & "/" & post.Length)
            ' The tone starts AudioDelay later in the post-delay MP3.
            Dim preStart = Array.FindIndex(DecodeMp3(pre.ToArray()), Function(s) Math.Abs(CInt(s)) > 8000)
            Dim postStart = Array.FindIndex(DecodeMp3(post.ToArray()), Function(s) Math.Abs(CInt(s)) > 8000)
            Assert.True(preStart > 0 AndAlso postStart > 0, preStart & "/" & postStart)
            Assert.InRange((postStart - preStart) / 48, 700, 1300)
        End Using
    End Sub

End Class
