Imports System.IO
Imports System.Net
Imports System.Threading
Imports CleanStreamService
Imports NAudio.Lame
Imports NAudio.Wave
Imports Xunit

''' <summary>
''' Issues 32 and 33: the audio classes on their own - the circular delay buffer, the sample-rate
''' counters, the HLS buffer packager and the MP3 web encoder.
''' </summary>
Public Class AudioClassTests

    <Fact>
    Public Sub CircularBufferKeepsUnreadBytesWhenFullAfterResetAndAfterResize()
        Dim buf As New DordaTroCircularBuffer(10), out(19) As Byte, full = False
        AddHandler buf.bufferFull, Sub() full = True
        buf.Write({1, 2, 3, 4, 5, 6, 7, 8}, 0, 8)
        ' A write that does not fit is cut to the free space; the unread bytes stay.
        Assert.Equal(1, buf.Write({9, 10, 11}, 0, 3))
        Assert.True(full)
        Assert.Equal(9, buf.Read(out, 0, 20, 0))
        Assert.Equal({1, 2, 3, 4, 5, 6, 7, 8, 9}, out.Take(9).ToArray())
        ' Nothing is left to read after Reset.
        buf.Write(out, 0, 4)
        buf.Reset()
        Assert.Equal(0, buf.Read(out, 0, 20, 0))
        ' A smaller buffer starts empty, takes writes and keeps its size on Reset.
        buf.Write(out, 0, 8)
        buf.Read(out, 0, 2, 0)
        buf.ReSizeBuffer(4)
        Assert.Equal(3, buf.Write({7, 8, 9}, 0, 3))
        Assert.Equal(3, buf.Read(out, 0, 20, 0))
        buf.Reset()
        Assert.Equal(4, buf.MaxLength)
    End Sub

    <Fact>
    Public Sub SampleRateCountersTakeAnyBitDepthCountFramesAndKeepRestoredRecords()
        If CleanStream.logger Is Nothing Then CleanStream.logger = log4net.LogManager.GetLogger("AudioClassTests")
        Dim pcm24 As New WaveFormat(48000, 24, 2)
        Assert.Equal(600, New sampleRateOutCounter(New BufferedWaveProvider(pcm24), False).Read(New Byte(599) {}, 0, 600))
        Assert.False(New sampleRateInCounter(pcm24, Nothing, "in").addSamples(600, 0))
        ' Sample mode: one second of 48 kHz audio read in a one-second window is 48000 frames.
        Dim frames As New sampleRateOutCounter(New BufferedWaveProvider(New WaveFormat(48000, 16, 2)), True) With {
            .interval = 1000, .globalcounter = 1, .start = Date.UtcNow.AddSeconds(-1)}
        frames.Read(New Byte(191999) {}, 0, 192000)
        Assert.InRange(frames.lastSamplerate, 46000, 48100)
        ' A stored history shorter than a day is kept.
        Dim stored = Enumerable.Range(0, 3).Select(Function(i) New sampleRateRecord(44100, 44100)).ToList()
        Dim restored As New sampleRateInCounter(New WaveFormat(48000, 16, 2), Nothing, "in", stored)
        Assert.Equal(3, restored.getSampleRate.Where(Function(r) r.sampleRate = 44100).Count())
    End Sub

    <Fact>
    Public Sub HlsBufferPackagerMetersMonoAudio()
        Dim p As New HLSBufferPackager("mono", 1, 0, New WaveFormat(48000, 16, 1))
        Dim tone(9599) As Byte
        For i = 1 To tone.Length - 1 Step 2 : tone(i) = &H40 : Next
        p.HLSBuffer.AddSamples(tone, 0, tone.Length)
        p.HLSMeter.Read(New Single(4799) {}, 0, 4800)
        Assert.Equal(-6, p.outLeftDB)
        Assert.Equal(-6, p.outRightDB)
    End Sub

    <Fact>
    Public Sub HlsBufferPackagerWebDavOutputWritesIntoItsDestination()
        Dim port = FreePort()
        Using listener As New HttpListener()
            listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
            listener.Start()
            Dim p As New HLSBufferPackager("dav", 1, 0, New WaveFormat(48000, 16, 2))
            p.AddWebDavOutputs("hls/", True, "dav", "", "", "http://127.0.0.1:" & port & "/")
            Dim request = listener.GetContextAsync()
            Assert.True(request.Wait(5000))
            Assert.Equal("/hls/dav.m3u8", request.Result.Request.Url.AbsolutePath)
            request.Result.Response.Close()
        End Using
    End Sub

    <Fact>
    Public Sub WebEncoderEncodesFloatInputReadInRealTime()
        ' Two seconds of a 1 kHz half-scale tone, added a second at a time.
        Dim tone = Enumerable.Range(0, 96000).Select(Function(i) CSng(0.5 * Math.Sin(2 * Math.PI * 1000 * (i \ 2) / 48000))).ToArray()
        Dim second(383999) As Byte
        Buffer.BlockCopy(tone, 0, second, 0, second.Length)
        Dim mp3 As New MemoryStream()
        Using enc As New webencoder(WaveFormat.CreateIeeeFloatWaveFormat(48000, 2), LAMEPreset.V9)
            enc.AddStream(mp3)
            enc.AddSamples(Nothing, New WaveInEventArgs(second, second.Length))
            Thread.Sleep(1000)
            enc.AddSamples(Nothing, New WaveInEventArgs(second, second.Length))
            Thread.Sleep(2500)
        End Using
        Dim pcm = DecodeMp3(mp3.ToArray())
        ' The tone comes out at half scale, not as noise, and none of it is dropped: about 2/3 of
        ' a sine's samples are above half its peak.
        Assert.InRange(pcm.Max(Function(s) Math.Abs(CInt(s))), 13000, 20000)
        Assert.InRange(pcm.Count(Function(s) Math.Abs(CInt(s)) > 8000) / 32400.0, 1.8, 2.2)
    End Sub

End Class
