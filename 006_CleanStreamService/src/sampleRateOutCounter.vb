' Wraps a wave provider and measures the rate at which audio is read through it. Each interval's
' rate is logged and kept in a rolling queue. Every Read adds either bytes or frames to a counter
' and then passes the read to the source unchanged. When the counter reaches interval times
' multipler, the rate is worked out from the time since the first Read of that period. That rate
' becomes a sampleRateRecord, which goes into a FixedSizedQueue and lastSamplerate, and the
' counter restarts. FixedSizedQueue trims itself to its Limit after each Enqueue.
Imports Newtonsoft.Json
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports System.Threading.Timer
Imports System.Threading

Public Class sampleRateOutCounter
    Implements IWaveProvider

    Public twentyfourshours As TimeSpan = New TimeSpan(1, 0, 0, 0, 0)
    Public minuteinterval As Integer = 10
    Public start As DateTime = DateTime.MinValue
    Public _intervalSampleRate As Long
    Public lastSamplerate As Integer = 48000
    ''' <summary>
    ''' 60000 ms times 10 minutes gives 600,000 ms per measuring period.
    ''' </summary>
    Public interval As Integer = 60000 * minuteinterval
    ''' <summary>
    ''' 60 / 10 × 24 = 144 records, which covers 24 hours of ten-minute periods.
    ''' </summary>
    Public sampleRateRecordQueue As New FixedSizedQueue(Of sampleRateRecord)() With {.Limit = CInt(60 / minuteinterval * 24)}
    ''' <summary>
    ''' Expected bytes or frames per millisecond at 48 kHz. The threshold interval × multipler
    ''' therefore equals one period of audio; for 16-bit that is 600,000 × 192 = 115,200,000 bytes.
    ''' </summary>
    Public multipler As Integer = 0

    Public globalcounter As Integer = 0
    Public firstTime As Boolean = True
    Public samples As Boolean = False

    Public _waveformat As WaveFormat
    Public sourceProvider As IWaveProvider


    Public Event updatePlayback()
    Public Sub New(source As IWaveProvider, Optional samples As Boolean = False)
        Me.samples = samples
        ' Must be set before the checks below, because WaveFormat reads sourceProvider.WaveFormat.
        sourceProvider = source
        _waveformat = source.WaveFormat
        If samples Then
            ' Counts frames, and 48 frames per millisecond is 48 kHz.
            multipler = 48
            Return

        End If
        If WaveFormat.BitsPerSample = 16 Then
            multipler = 48 * 4
        ElseIf WaveFormat.BitsPerSample = 32 Then
            multipler = 48 * 8
        Else
            multipler = 48 * WaveFormat.BlockAlign
        End If
    End Sub
    Public Sub New(source As ISampleProvider, Optional samples As Boolean = False)
        Me.samples = samples
        sourceProvider = source.ToWaveProvider()
        _waveformat = source.WaveFormat
        If samples Then

            multipler = 48
            Return
        End If
        If WaveFormat.BitsPerSample = 16 Then
            multipler = 48 * 4
        ElseIf WaveFormat.BitsPerSample = 32 Then
            multipler = 48 * 8
        End If
    End Sub

    ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
        Get
            Return sourceProvider.WaveFormat
        End Get
    End Property

    Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read

        Dim thistime As DateTime = Date.UtcNow

        ' The period's start time is taken at the first Read after each reset.
        If globalcounter = 0 Then start = thistime


        ' In sample mode the bytes read are counted as frames.
        globalcounter += If(samples, count \ WaveFormat.BlockAlign, count)

        ' A period closes on bytes or frames counted, not on clock time, so span measures how long
        ' that much audio actually took.
        If globalcounter >= interval * multipler Then
            Dim span As Double = thistime.Subtract(start).TotalMilliseconds
            Dim record As sampleRateRecord = Nothing
            If samples Then
                record = New sampleRateRecord(globalcounter / span * 1000, CLng(globalcounter / span * 1000))
            ElseIf _waveformat.BitsPerSample = 16 Then
                ' Dividing the byte count by 4 gives 16-bit stereo frames; 115,200,000 bytes over
                ' 600,000 ms gives 48,000.
                record = New sampleRateRecord(((globalcounter / 2) / 2) / span * 1000, CLng(((globalcounter / 2) / 2) / span * 1000))
            ElseIf _waveformat.BitsPerSample = 32 Then
                record = New sampleRateRecord(((globalcounter / 2) / 4) / span * 1000, CLng(((globalcounter / 2) / 4) / span * 1000))
            Else
                record = New sampleRateRecord(globalcounter / _waveformat.BlockAlign / span * 1000, CLng(globalcounter / _waveformat.BlockAlign / span * 1000))
            End If

            sampleRateRecordQueue.Enqueue(record)

            ' CInt rounds the fractional rate to the nearest whole number.
            lastSamplerate = CInt(record.sampleRate)

            globalcounter = 0

            ' Serializing and logging run on a separate thread, so Read does not wait for them.
            Dim thread As New Thread(Sub()
                                         CleanStream.logger.Debug("SamplesOut" & JsonConvert.SerializeObject(record).ToString)
                                     End Sub)
            thread.Start()
        End If

        ' The count is added before reading, so it is the requested count rather than the bytes
        ' returned.
        Return sourceProvider.Read(buffer, offset, count)
    End Function

End Class
<Serializable>
Public Class sampleRateRecord
    Public sampleRate As Double
    Public recordedTime As DateTime
    Public recordedTimeUTC As DateTime
    Public sampleRateInterval As Int64 = 0

    Public Sub New(rate As Double, _sampleRateInterval As Int64)
        sampleRateInterval = _sampleRateInterval
        Me.sampleRate = rate
        ' recordedTime holds local time and recordedTimeUTC holds the same moment in UTC.
        recordedTime = DateTime.Now
        recordedTimeUTC = recordedTime.ToUniversalTime
    End Sub
    Public Sub New(rate As Double, _sampleRateInterval As Int64, _date As DateTime)
        sampleRateInterval = _sampleRateInterval
        Me.sampleRate = rate
        Me.recordedTime = _date
        Me.recordedTimeUTC = recordedTime.ToUniversalTime
    End Sub
End Class
Public Class FixedSizedQueue(Of T)
    Public q As New System.Collections.Concurrent.ConcurrentQueue(Of T)()
    Private lockObject As New Object()

    Public Property Limit As Integer

    ''' <summary>
    ''' The item is added without the lock; trimming happens under the lock, so concurrent callers
    ''' do not trim at the same time.
    ''' </summary>
    Public Sub Enqueue(obj As T)
        q.Enqueue(obj)
        SyncLock lockObject
            Dim overflow As T
            ' The empty loop body means the condition does the work, dequeuing the oldest items
            ' until Count is no more than Limit or the queue is empty.
            Do
            Loop While q.Count > Limit AndAlso q.TryDequeue(overflow)
        End SyncLock
    End Sub
End Class
