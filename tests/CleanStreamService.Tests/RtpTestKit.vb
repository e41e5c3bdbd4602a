Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Sends RTP L24 stereo (payload type 96, 5 ms packets) to 127.0.0.1:port. Send sends mono
''' samples at about four times real time; made with left and right, the sender sends a 1 kHz sine
''' whose peak on each channel is Left and Right (0: silence; both may change meanwhile) at the
''' real rate on its own thread until Dispose.
''' </summary>
Friend Class RtpSender
    Implements IDisposable
    Public Left As Single, Right As Single
    Private ReadOnly udp As New UdpClient()
    Private ReadOnly target As IPEndPoint
    Private sequence As Integer
    Private timestamp As UInteger
    Private ReadOnly worker As Thread
    Private running As Boolean

    Public Sub New(port As Integer)
        target = New IPEndPoint(IPAddress.Loopback, port)
    End Sub

    Public Sub New(port As Integer, left As Single, right As Single)
        Me.New(port)
        Me.Left = left
        Me.Right = right
        running = True
        worker = New Thread(AddressOf Run) With {.IsBackground = True}
        worker.Start()
    End Sub

    ''' <summary>One packet of 240 frames; sample(frame, channel) gives each value.</summary>
    Private Sub SendPacket(sample As Func(Of Integer, Integer, Single))
        Dim packet(12 + 240 * 6 - 1) As Byte
        packet(0) = &H80
        packet(1) = 96
        packet(2) = CByte((sequence >> 8) And &HFF) : packet(3) = CByte(sequence And &HFF)
        BitConverter.GetBytes(timestamp).Reverse().ToArray().CopyTo(packet, 4)
        packet(8) = 1
        For f = 0 To 239
            For c = 0 To 1
                Dim v As Integer = CInt(Math.Max(-1.0F, Math.Min(1.0F, sample(f, c))) * 8388607)
                Dim o = 12 + f * 6 + c * 3
                packet(o) = CByte((v >> 16) And &HFF) : packet(o + 1) = CByte((v >> 8) And &HFF) : packet(o + 2) = CByte(v And &HFF)
            Next
        Next
        ' Unconnected, so a port nobody listens on yet refuses nothing.
        udp.Send(packet, packet.Length, target)
        sequence = (sequence + 1) And &HFFFF
        timestamp += 240UI
    End Sub

    Public Sub Send(samples As Single())
        For start = 0 To samples.Length - 240 Step 240
            SendPacket(Function(f, c) samples(start + f))
            If sequence Mod 20 = 0 Then Thread.Sleep(25)
        Next
    End Sub

    Private Sub Run()
        Dim clock = Stopwatch.StartNew()
        Dim n As Long = 0
        While running
            Dim ts As Long = timestamp
            SendPacket(Function(f, c) CSng(Math.Sin(2 * Math.PI * ((ts + f) Mod 48) / 48) * If(c = 0, Left, Right)))
            n += 1
            Dim wait As Long = n * 5 - clock.ElapsedMilliseconds
            If wait > 0 Then Thread.Sleep(CInt(wait))
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        running = False
        If worker IsNot Nothing Then worker.Join(1000)
        udp.Close()
    End Sub
End Class

Public Module RtpTestKit
    Public Function FreeUdpPort() As Integer
        Using probe As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Return CType(probe.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function

    ''' <summary>
    ''' Mono 16-bit PCM of an MP3 through ffmpeg.
    ''' </summary>
    Public Function DecodeMp3(mp3() As Byte) As Short()
        Dim file As String = IO.Path.GetTempFileName()
        IO.File.WriteAllBytes(file, mp3)
        Try
            Dim info As New ProcessStartInfo("ffmpeg", "-v error -f mp3 -i """ & file & """ -f s16le -ac 1 -ar 48000 -") With {
                .UseShellExecute = False, .RedirectStandardOutput = True}
            Using p = Process.Start(info), pcm As New IO.MemoryStream()
                p.StandardOutput.BaseStream.CopyTo(pcm)
                Xunit.Assert.True(p.WaitForExit(10000))
                Xunit.Assert.Equal(0, p.ExitCode)
                Dim samples(CInt(pcm.Length \ 2) - 1) As Short
                Buffer.BlockCopy(pcm.ToArray(), 0, samples, 0, samples.Length * 2)
                Return samples
            End Using
        Finally
            IO.File.Delete(file)
        End Try
    End Function
End Module
