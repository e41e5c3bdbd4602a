' Pairs an RTMPPackager with a BufferedWaveProvider. AddSamples pushes raw audio bytes into the
' buffer, State reports the client state of the first RTMP socket, and the metadata methods hand
' key/value pairs to the packager.
Imports NAudio.Wave


Imports CleanStreamPrototypes
Imports Newtonsoft.Json

Imports RTMP
Imports Newtonsoft.Json.Linq
Imports log4net

Public Class RTMPPackageProvider


    Public RTMP As RTMPPackager
    Public buffer As BufferedWaveProvider

    Event SocketStateChanged(sender As Object, e As System.EventArgs, id As String)

    Public Sub New(settings As rtmpSettings)
    End Sub

    Public Sub AddSamples(_buffer() As Byte, offset As Integer, count As Integer)
        Me.buffer.AddSamples(_buffer, offset, count)
    End Sub
    ReadOnly Property State As RTMPSocket.ClientState
        Get
            ' Only socket index 0 is consulted, whatever other sockets the packager holds.
            Return RTMP.RTMPSockets(0).State
        End Get
    End Property
    Public ID As String
    Public Sub SetMetaData(kvp As Dictionary(Of String, String))
        RTMP.SetMetadata(kvp)
    End Sub
    Public Function GetMetaData(key As String) As String
        Return RTMP.GetMetadata(key)
    End Function
End Class
