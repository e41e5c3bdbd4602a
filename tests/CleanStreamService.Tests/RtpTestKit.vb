Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>Sends mono samples as RTP L24 stereo (payload type 96, 5 ms packets) at about four times real time.</summary>
Friend Class RtpSender
    Implements IDisposable
    Private ReadOnly udp As New UdpClient()
    Private ReadOnly target As IPEndPoint
    Private sequence As Integer
    Private timestamp As UInteger

    Public Sub New(port As Integer)
        target = New IPEndPoint(IPAddress.Loopback, port)
    End Sub

    Public Sub Send(samples As Single())
        For start = 0 To samples.Length - 240 Step 240
            Dim packet(12 + 240 * 6 - 1) As Byte
            packet(0) = &H80
            packet(1) = 96
            packet(2) = CByte((sequence >> 8) And &HFF) : packet(3) = CByte(sequence And &HFF)
            BitConverter.GetBytes(timestamp).Reverse().ToArray().CopyTo(packet, 4)
            packet(8) = 1
            For f = 0 To 239
                Dim v As Integer = CInt(Math.Max(-1.0F, Math.Min(1.0F, samples(start + f))) * 8388607)
                For c = 0 To 1
                    Dim o = 12 + f * 6 + c * 3
                    packet(o) = CByte((v >> 16) And &HFF) : packet(o + 1) = CByte((v >> 8) And &HFF) : packet(o + 2) = CByte(v And &HFF)
                Next
            Next
            udp.Send(packet, packet.Length, target)
            sequence = (sequence + 1) And &HFFFF
            timestamp += 240UI
            If sequence Mod 20 = 0 Then Thread.Sleep(25)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        udp.Close()
    End Sub
End Class

Public Module RtpTestKit
    Public Function FreeUdpPort() As Integer
        Using probe As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            Return CType(probe.Client.LocalEndPoint, IPEndPoint).Port
        End Using
    End Function
End Module
