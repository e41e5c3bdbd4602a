' Sends audio to RTMP outputs after a delay and meters the audio as it leaves the delay buffer.
' Audio comes in through AddSamples into a memory buffer built with a ten-second TimeSpan and the
' configured audio delay. It is read through a SampleChannel, whose meter event updates the left
' and right readings, and a sample-rate counter that StartPackager gives to the packager. Output
' sockets get ids from 1 to 99, and their state changes are raised again, tagged with the packager
' id.
Imports ccsAsio, NAudio.Wave.SampleProviders, NAudio.Wave, System.Timers, RTMP, CleanStreamPrototypes

''' <summary>
''' All four setters are private, so the values can only come from the constructor.
''' </summary>
Public Class MaxSampleEventArgs
    Inherits EventArgs
    Private _maxSampleLeft As Single
    Private _minSampleLeft As Single
    <DebuggerStepThrough()>
    Sub New(minValueLeft As Single, maxValueLeft As Single, minValueRight As Single, maxValueRight As Single)
        Me.MaxSampleLeft = maxValueLeft
        Me.MinSampleLeft = minValueLeft
        Me.MaxSampleRight = maxValueRight
        Me.MinSampleRight = minValueRight
    End Sub
    Public Property MaxSampleLeft As Single
        Get
            Return _maxSampleLeft
        End Get
        Private Set(ByVal value As Single)
            _maxSampleLeft = value
        End Set
    End Property
    Public Property MinSampleLeft As Single
        Get
            Return _minSampleLeft
        End Get
        Private Set(ByVal value As Single)
            _minSampleLeft = value
        End Set
    End Property

    Private _maxSampleRight As Single
    Private _minSampleRight As Single

    Public Property MaxSampleRight As Single
        Get
            Return _maxSampleRight
        End Get
        Private Set(ByVal value As Single)
            _maxSampleRight = value
        End Set
    End Property
    Public Property MinSampleRight As Single
        Get
            Return _minSampleRight
        End Get
        Private Set(ByVal value As Single)
            _minSampleRight = value
        End Set
    End Property
End Class
Public Class RtmpBufferPackager
    Implements IDisposable
    ''' <summary>
    ''' The range for scaling peak samples into meter values; both ends are cast to Integer when
    ''' passed to the helper.
    ''' </summary>
    Public MinDb As Double = -50
    Public MaxDb As Double = 0



    ''' <summary>
    ''' Latest meter readings. The meter event writes them and StopPackager resets them to 0.
    ''' </summary>
    Public outLeftDB As Integer = 0
    Public outRightDB As Integer = 0
    Public rtmpPackager As RTMP.RTMPPackager
    Public rtmpBuffer As ccsAsio.memoryBufferProvider
    Public rtmpMeter As SampleChannel
    Public sampleOutCounter As sampleRateOutCounter

    ''' <summary>
    ''' The id is stored on the packager, so the socket events forwarded by AddOutput carry whatever
    ''' id the packager holds when they fire.
    ''' </summary>
    Public Property Id As Integer
        Get
            Return rtmpPackager.Id
        End Get
        Set(value As Integer)
            rtmpPackager.Id = value
        End Set
    End Property
    Public Sub New(ByVal rtmp As rtmpSettings, ByVal Format As WaveFormat)
        rtmpPackager = New RTMP.RTMPPackager(rtmp.Name) With {.Bitrate = rtmp.Bitrate, .Profile = rtmp.Profile, .Id = rtmp.Id, .InternallyTriggered = rtmp.InternallyTriggered}
        rtmpPackager.MetadataHistory.DaysToKeep = rtmp.DaysToKeep
        ' The reads chain buffer, then SampleChannel, then counter, and the packager reads from
        ' the end of that chain.
        rtmpBuffer = New ccsAsio.memoryBufferProvider(Format, New TimeSpan(0, 0, 10), rtmp.AudioDelay)
        rtmpBuffer.ReadFully = False
        rtmpBuffer.DiscardOnBufferOverflow = True
        rtmpMeter = New NAudio.Wave.SampleProviders.SampleChannel(rtmpBuffer)
        sampleOutCounter = New sampleRateOutCounter(rtmpMeter, False)
        ' NAudio raises PreVolumeMeter as samples are read through the SampleChannel, so the
        ' readings show audio after the buffer delay.
        AddHandler rtmpMeter.PreVolumeMeter, AddressOf PostDelayMeter


    End Sub
    Private Sub PostDelayMeter(ByVal sender As Object, ByVal e As NAudio.Wave.SampleProviders.StreamVolumeEventArgs)
        ' Events without peak data, or with a NaN left peak, leave the previous readings in place.
        ' The right reading uses index 1, so the format needs at least two channels.
        If e.MaxSampleValues Is Nothing Then Exit Sub
        If Double.IsNaN(e.MaxSampleValues(0)) Then Exit Sub
        outLeftDB = Helpers.GetMeterValue(e.MaxSampleValues(0), CInt(MinDb), CInt(MaxDb))
        outRightDB = Helpers.GetMeterValue(e.MaxSampleValues(1), CInt(MinDb), CInt(MaxDb))
    End Sub

    ''' <summary>
    ''' Init comes before Play and gives the packager the counter at the end of the chain as its
    ''' audio source.
    ''' </summary>
    Public Sub StartPackager()
        rtmpPackager.Init(sampleOutCounter)
        rtmpPackager.Play()
    End Sub
    ''' <summary>
    ''' Zeroes the meters so they stop showing the last peak once output has stopped.
    ''' </summary>
    Public Sub StopPackager()
        rtmpPackager.Stop()
        outRightDB = 0
        outLeftDB = 0
    End Sub
    Public Property OutputStatus As String
        Get
            ' Reports playing sockets over total sockets as text; for example, two playing of
            ' three gives "2\3". The setter ignores any assigned value.
            Return rtmpPackager.RTMPSockets.ToList.FindAll(Function(x As RTMP.RTMPSocket)
                                                               Return x.State = RTMP.RTMPSocket.ClientState.Playing
                                                           End Function).Count & "\" & rtmpPackager.RTMPSockets.Length
        End Get
        Set(ByVal value As String)

        End Set
    End Property
    ReadOnly Property ConnectedEncoder As Integer
        Get
            Return rtmpPackager.RTMPSockets.ToList.FindAll(Function(x As RTMP.RTMPSocket)
                                                               Return x.State = RTMP.RTMPSocket.ClientState.Playing
                                                           End Function).Count
        End Get
    End Property
    ReadOnly Property TotalEncoder As Integer
        Get
            Return rtmpPackager.RTMPSockets.Length
        End Get
    End Property
    Public Property Delay As Integer
        Get
            ' Once Dispose has set rtmpBuffer to Nothing, the getter falls through and returns 0,
            ' the Integer default.
            If Not rtmpBuffer Is Nothing Then
                Return rtmpBuffer.DelayOffset
            End If
        End Get
        Set(value As Integer)
            If Not rtmpBuffer Is Nothing Then
                rtmpBuffer.DelayBy(value)
            End If
        End Set
    End Property
    Public Sub AddSamples(buffer As Byte(), offset As Integer, count As Integer)
        ' Samples that arrive after Dispose are ignored.
        If Not rtmpBuffer Is Nothing Then
            rtmpBuffer.AddSamples(buffer, offset, count)
        End If
    End Sub
    Public Sub ClearBuffer()
        ' rtmpBuffer must still be set, so this has to be called before Dispose.
        rtmpBuffer.ClearBuffer()
    End Sub
    Public Event SocketStateChanged(ByVal packagerid As Integer, ByVal socket As RTMP.RTMPSocket, ByVal e As EventArgs)
    Public Sub AddOutput(socket As RTMP.RTMPSocket)
        ' Each socket gets its own handler that forwards StateChanged with the current packager
        ' id. An id of -1 marks a socket that still needs one, and the id is assigned before the
        ' packager receives the socket.
        AddHandler socket.StateChanged, Sub(sender, e)
                                            RaiseEvent SocketStateChanged(Id, sender, e)
                                        End Sub
        If socket.Id = -1 Then
            socket.Id = GetNextOutputId()
        End If
        rtmpPackager.AddOutput(socket)
    End Sub
    Public Sub DeleteOutput(id As Integer)
        rtmpPackager.DeleteOutput(id)
    End Sub
    Public Function GetNextOutputId() As Integer
        ' Returns the lowest id from 1 to 99 not used by an existing socket; for example, sockets
        ' 1, 2 and 4 give 3. When all 99 are taken, it returns -1.
        For i = 1 To 99
            Dim item = rtmpPackager.RTMPSockets.ToList.Find(Function(x As RTMP.RTMPSocket)
                                                                Return x.Id = i
                                                            End Function)
            If item Is Nothing Then
                Return i
            End If
        Next
        Return -1
    End Function
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Disposes the packager first, then empties the buffer and drops it, so later AddSamples
        ' and Delay calls find Nothing and do nothing.
        rtmpPackager.Dispose()
        rtmpBuffer.ClearBuffer()
        rtmpBuffer = Nothing
    End Sub

End Class

''' <summary>
''' The constructor of RtmpBufferPackager reads these values; AudioDelay goes to the buffer and
''' DaysToKeep to the packager's metadata history.
''' </summary>
Public Class rtmpSettings
    Public Name As String = "Rtmp Encoder"
    Public Bitrate As Integer = 32000
    Public Profile As CleanStreamPrototypes.CodecProfile = CodecProfile.AACPlusStereo
    Public Id As Integer
    Public InternallyTriggered As Boolean = False
    Public AudioDelay As Integer = 0
    Public DaysToKeep As Integer = 7
End Class
''' <summary>
''' Describes one RTMP publishing target, including its credentials.
''' </summary>
Public Class rtmpOutputSocket
    Public Name As String
    Public Host As String
    Public PublishPath As String
    Public StreamName As String
    Public Username As String
    Public Password As String
    Public Id As Integer
End Class

''' <summary>
''' Pairs an object with the delegate meant to process it.
''' </summary>
Friend Class WorkItem
    Public WorkObject As Object
    Public [Delegate] As WorkDelegate
End Class
