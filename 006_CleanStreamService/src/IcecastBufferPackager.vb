' Wraps an Icecast packager with a delay buffer and a level meter for one encoder. Audio enters
' through AddSamples into a ten-second memoryBufferProvider, is read through a SampleChannel whose
' pre-volume event updates the two output meter fields, and reaches the packager as a wave
' provider when StartPackager runs. Output sockets are registered through AddOutput, which gives
' each one a free id and re-raises its state changes tagged with this packager's Id. The settings
' classes at the end carry the configuration the constructor reads.
Imports CleanStreamPrototypes
Imports ccsAsio
Imports NAudio.Wave.SampleProviders
Imports Icecast
Public Class IcecastBufferPackager
    Implements IDisposable

    Public Delegate Sub SocketStateChangedEventHandler(packagerid As Integer, socket As IcecastSocket, e As EventArgs)

    ''' <summary>
    ''' Decibel range passed to GetMeterValue for both channels.
    ''' </summary>
    Public MinDb As Double = (-50)
    Public MaxDb As Double = 0

    ''' <summary>
    ''' Last meter readings, written from the SampleChannel volume event and reset to 0 by
    ''' StopPackager.
    ''' </summary>
    Public outLeftDB As Integer = 0
    Public outRightDB As Integer = 0

    Public icecastPackager As Icecast.IcecastPackager
    Public icecastBuffer As memoryBufferProvider
    Public icecastMeter As SampleChannel

    Public Event SocketStateChanged As SocketStateChangedEventHandler



    Public Property Id As Integer
        Get
            Return icecastPackager.Id
        End Get
        Set(value As Integer)
            icecastPackager.Id = value
        End Set
    End Property

    Public Sub New(icecast As icecastSettings, Format As NAudio.Wave.WaveFormat)
        ' Copies name, bitrate, profile, id and trigger mode from the settings, so Id afterwards
        ' reads and writes through to the packager.
        icecastPackager = New IcecastPackager(icecast.Name) With {.Bitrate = icecast.Bitrate, .Profile = icecast.Profile, .Id = icecast.Id, .InternallyTriggered = icecast.InternallyTriggered}
        icecastPackager.MetadataHistory.DaysToKeep = icecast.DaysToKeep
        ' The buffer holds ten seconds of audio in the incoming format and applies the configured
        ' AudioDelay.
        icecastBuffer = New memoryBufferProvider(Format, New TimeSpan(0, 0, 10), icecast.AudioDelay)
        icecastBuffer.ReadFully = False
        icecastBuffer.DiscardOnBufferOverflow = True
        icecastMeter = New SampleChannel(icecastBuffer)
        ' The meter sits between buffer and packager, so it measures audio after the delay.
        AddHandler icecastMeter.PreVolumeMeter, AddressOf PostDelayMeter
    End Sub

    Private Sub PostDelayMeter(sender As Object, e As StreamVolumeEventArgs)
        If (e.MaxSampleValues IsNot Nothing) Then
            ' Only the left value is tested for NaN, and index 1 is read as the right channel;
            ' when the left value is NaN, both fields keep their previous readings.
            If (Not Double.IsNaN(e.MaxSampleValues(0))) Then
                outLeftDB = GetMeterValue(e.MaxSampleValues(0), MinDb, MaxDb)
                outRightDB = GetMeterValue(e.MaxSampleValues(1), MinDb, MaxDb)
            End If
        End If
    End Sub

    Public Sub StartPackager()
        ' Init is called with the meter chain before Play, so the packager reads from the delayed
        ' buffer.
        icecastPackager.Init(icecastMeter.ToWaveProvider())
        icecastPackager.Play()
    End Sub

    Public Sub StopPackager()
        icecastPackager.Stop()
        ' Zeroing the fields stops a display from holding the last level after output ends.
        outRightDB = 0
        outLeftDB = 0
    End Sub

    Public Property OutputStatus As String
        Get
            ' Gives connected over total, so two of three sockets connected yields "2\3".
            Return icecastPackager.IcecastSockets.ToList().FindAll(Function(x As Icecast.IcecastSocket) As Boolean
                                                                       Return x.State = IcecastSocket.ClientState.Connected
                                                                   End Function).Count & "\" & icecastPackager.IcecastSockets.Length
        End Get
        Set(value As String)

        End Set
    End Property

    Public ReadOnly Property ConnectedEncoder As Integer
        Get
            Return icecastPackager.IcecastSockets.ToList().FindAll(Function(x As Icecast.IcecastSocket) As Boolean
                                                                       Return x.State = IcecastSocket.ClientState.Connected
                                                                   End Function).Count
        End Get
    End Property

    Public ReadOnly Property TotalEncoder As Integer
        Get
            Return icecastPackager.IcecastSockets.Length
        End Get
    End Property

    Public Property Delay As Integer
        Get
            If (icecastBuffer IsNot Nothing) Then
                Return icecastBuffer.DelayOffset
            Else
                ' For an Integer property, Nothing becomes 0, so a missing buffer reads the same
                ' as no delay.
                Return Nothing
            End If
        End Get
        Set(value As Integer)
            If (icecastBuffer IsNot Nothing) Then
                icecastBuffer.DelayBy(value)
            End If
        End Set
    End Property

    Public Sub AddSamples(buffer() As Byte, offset As Integer, count As Integer)
        If (icecastBuffer IsNot Nothing) Then
            icecastBuffer.AddSamples(buffer, offset, count)
        End If
    End Sub

    Public Sub ClearBuffer()
        icecastBuffer.ClearBuffer()
    End Sub

    Public Sub AddOutput(socket As IcecastSocket)
        ' The handler reads Id when the event fires, so a later change to Id is reported.
        AddHandler socket.StateChanged, Sub(sender As Object, e As EventArgs)
                                            RaiseEvent SocketStateChanged(Id, CType(sender, IcecastSocket), e)
                                        End Sub
        ' An id of -1 means the socket has none yet and takes the lowest free one.
        If (socket.Id = -1) Then
            socket.Id = GetNextOutputId()
        End If

        icecastPackager.AddOutput(socket)


    End Sub

    Public Sub DeleteOutput(id As Integer)
        icecastPackager.DeleteOutput(id)
    End Sub

    Public Function GetNextOutputId() As Integer
        ' Returns the smallest id from 1 to 99 not used by a socket, so existing ids 1, 2 and 4
        ' give 3; if all 99 are taken the result is -1.
        For i As Integer = 1 To 99
            If (icecastPackager.IcecastSockets.ToList.Find(Function(x As IcecastSocket) x.Id = i) Is Nothing) Then
                Return i
            End If
        Next
        Return -1
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The packager is disposed before the buffer it reads from is cleared and released.
        icecastPackager.Dispose()
        icecastBuffer.ClearBuffer()
        icecastBuffer = Nothing
    End Sub
End Class

Public Class icecastSettings
    Public Name As String = "Icecast Encoder"
    Public Bitrate As Integer = 32000
    Public Profile As CleanStreamPrototypes.CodecProfile = CodecProfile.MP3Stereo
    Public Id As Integer
    Public InternallyTriggered As Boolean = False
    Public AudioDelay As Integer = 0
    Public DaysToKeep As Integer = 7
End Class


Public Class icecastOutputSocket
    Public Name As String
    Public Host As String
    Public Mount As String
    Public StreamName As String
    Public Username As String
    Public Password As String
    Public Id As Integer
End Class
