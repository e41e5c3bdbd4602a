Imports System.Runtime.InteropServices
Imports log4net
Imports NAudio.Wave
Imports NAudio.Wave.Asio

Namespace Global.ccsAsio

    ''' <summary>
    ''' How a unit's two input channels are mixed before anything else sees them. The names are
    ''' stored in Settings.xml.
    ''' </summary>
    Public Enum ChannelMixMode
        None
        Stereo
        MonoLeft
        MonoRight
        MonoSum
        SwapLR
    End Enum

    ''' <summary>
    ''' Applies a ChannelMixMode in place to interleaved stereo audio: None and Stereo leave it as
    ''' it is, MonoLeft and MonoRight copy one channel to both, MonoSum puts (L + R) / 2 on both and
    ''' SwapLR exchanges the channels.
    ''' </summary>
    Public Module ChannelMixer

        Public Sub MixFloat(buffer() As Byte, bytes As Integer, mode As ChannelMixMode)
            If mode = ChannelMixMode.None OrElse mode = ChannelMixMode.Stereo Then Return
            Dim n = (bytes \ 8) * 2
            Dim samples = New Single(n - 1) {}
            System.Buffer.BlockCopy(buffer, 0, samples, 0, n * 4)
            For i = 0 To n - 2 Step 2
                Dim l = samples(i), r = samples(i + 1)
                Select Case mode
                    Case ChannelMixMode.MonoLeft : r = l
                    Case ChannelMixMode.MonoRight : l = r
                    Case ChannelMixMode.MonoSum : l = (l + r) / 2.0F : r = l
                    Case ChannelMixMode.SwapLR : Dim t = l : l = r : r = t
                End Select
                samples(i) = l : samples(i + 1) = r
            Next
            System.Buffer.BlockCopy(samples, 0, buffer, 0, n * 4)
        End Sub

        Public Sub MixPcm16(buffer() As Byte, bytes As Integer, mode As ChannelMixMode)
            If mode = ChannelMixMode.None OrElse mode = ChannelMixMode.Stereo Then Return
            Dim n = (bytes \ 4) * 2
            Dim samples = New Short(n - 1) {}
            System.Buffer.BlockCopy(buffer, 0, samples, 0, n * 2)
            For i = 0 To n - 2 Step 2
                Dim l = samples(i), r = samples(i + 1)
                Select Case mode
                    Case ChannelMixMode.MonoLeft : r = l
                    Case ChannelMixMode.MonoRight : l = r
                    Case ChannelMixMode.MonoSum : l = CShort((CInt(l) + r) \ 2) : r = l
                    Case ChannelMixMode.SwapLR : Dim t = l : l = r : r = t
                End Select
                samples(i) = l : samples(i + 1) = r
            Next
            System.Buffer.BlockCopy(samples, 0, buffer, 0, n * 2)
        End Sub

    End Module

    ''' <summary>
    ''' The delay buffer: a circular buffer of bufferDuration that is read delay milliseconds behind
    ''' the writer. Until the writer has filled the delay the reader gets silence. DelayBy changes
    ''' the delay on the next Read (the reader jumps back, repeating audio, or forward, skipping it).
    ''' </summary>
    Public Class memoryBufferProvider
        Implements IWaveProvider

        Public circularBuffer As CleanStreamService.DordaTroCircularBuffer
        Private ReadOnly _format As WaveFormat
        Private _delay As Integer

        ''' <summary>When True a Read always returns the count asked for, padded with silence.</summary>
        Public Property ReadFully As Boolean = True
        ''' <summary>When True samples that do not fit are dropped; otherwise AddSamples throws.</summary>
        Public Property DiscardOnBufferOverflow As Boolean

        Public Sub New(format As WaveFormat, bufferDuration As TimeSpan, delay As Integer)
            _format = format
            Dim length = CInt(format.AverageBytesPerSecond * bufferDuration.TotalSeconds)
            length -= length Mod format.BlockAlign
            circularBuffer = New CleanStreamService.DordaTroCircularBuffer(length)
            _delay = 0
            If delay > 0 Then
                DelayBy(delay)
                ' The writer starts the delay ahead of the reader, over silence.
                circularBuffer.Reset()
                circularBuffer.BufferedBytes = circularBuffer.DelayAmount
            End If
        End Sub

        Public ReadOnly Property WaveFormat As WaveFormat Implements IWaveProvider.WaveFormat
            Get
                Return _format
            End Get
        End Property

        ''' <summary>The delay in milliseconds.</summary>
        Public ReadOnly Property DelayOffset As Integer
            Get
                Return _delay
            End Get
        End Property

        Public ReadOnly Property BufferLength As Integer
            Get
                Return circularBuffer.MaxLength
            End Get
        End Property

        Public ReadOnly Property BufferedBytes As Integer
            Get
                Return circularBuffer.BufferedBytes
            End Get
        End Property

        Public ReadOnly Property BufferedDuration As TimeSpan
            Get
                Return TimeSpan.FromSeconds(BufferedBytes / _format.AverageBytesPerSecond)
            End Get
        End Property

        Public ReadOnly Property BufferedDurationMilliseconds As Integer
            Get
                Return CInt(BufferedDuration.TotalMilliseconds)
            End Get
        End Property

        ''' <summary>
        ''' Sets the delay in milliseconds; it acts at the next Read. A delay longer than the buffer
        ''' is cut to what the buffer holds.
        ''' </summary>
        Public Sub DelayBy(milliseconds As Integer)
            If milliseconds < 0 Then milliseconds = 0
            Dim bytes = (CLng(milliseconds) * _format.SampleRate \ 1000) * _format.BlockAlign
            Dim max = circularBuffer.MaxLength - _format.BlockAlign
            If bytes > max Then
                bytes = max
                milliseconds = CInt(bytes * 1000 \ _format.AverageBytesPerSecond)
            End If
            _delay = milliseconds
            circularBuffer.DelayAmount = CInt(bytes)
        End Sub

        Public Sub AddSamples(buffer() As Byte, offset As Integer, count As Integer)
            If count <= 0 Then Return
            ' The buffer counts equal read and write positions as empty, so one block stays free.
            Dim free = circularBuffer.MaxLength - circularBuffer.BufferedBytes - _format.BlockAlign
            If count > free Then
                If Not DiscardOnBufferOverflow Then Throw New InvalidOperationException("Buffer full")
                count = Math.Max(0, free - free Mod _format.BlockAlign)
                If count = 0 Then Return
            End If
            circularBuffer.Write(buffer, offset, count)
        End Sub

        Public Function Read(buffer() As Byte, offset As Integer, count As Integer) As Integer Implements IWaveProvider.Read
            Dim got = circularBuffer.Read(buffer, offset, count, 0)
            If ReadFully AndAlso got < count Then
                Array.Clear(buffer, offset + got, count - got)
                Return count
            End If
            Return got
        End Function

        ''' <summary>Empties the buffer; the delay stays.</summary>
        Public Sub ClearBuffer()
            circularBuffer.Reset()
            circularBuffer.BufferedBytes = circularBuffer.DelayAmount
        End Sub
    End Class

    ''' <summary>Peak levels of a block, in the ccsAsio namespace that the meters name.</summary>
    Public Class MaxSampleEventArgs
        Inherits CleanStreamService.MaxSampleEventArgs
        Public Sub New(minValueLeft As Single, maxValueLeft As Single, minValueRight As Single, maxValueRight As Single)
            MyBase.New(minValueLeft, maxValueLeft, minValueRight, maxValueRight)
        End Sub
    End Class

    ''' <summary>
    ''' One ASIO buffer switch: the driver's input and output buffers (one per channel) in its
    ''' native sample type.
    ''' </summary>
    Public Class AsioEventArgs
        Inherits EventArgs

        Private ReadOnly _args As AsioAudioAvailableEventArgs

        Public Sub New(args As AsioAudioAvailableEventArgs)
            _args = args
        End Sub

        Public ReadOnly Property InputBuffers As IntPtr()
            Get
                Return _args.InputBuffers
            End Get
        End Property
        Public ReadOnly Property OutputBuffers As IntPtr()
            Get
                Return _args.OutputBuffers
            End Get
        End Property
        Public ReadOnly Property SamplesPerBuffer As Integer
            Get
                Return _args.SamplesPerBuffer
            End Get
        End Property
        Public ReadOnly Property AsioSampleType As AsioSampleType
            Get
                Return _args.AsioSampleType
            End Get
        End Property
        Public Property WrittenToOutputBuffers As Boolean
            Get
                Return _args.WrittenToOutputBuffers
            End Get
            Set(value As Boolean)
                _args.WrittenToOutputBuffers = value
            End Set
        End Property

        ''' <summary>
        ''' Interleaves channels firstChannel .. firstChannel + channels - 1 of the input as floats
        ''' into samples; a channel past the driver's last repeats the last one. Returns the count
        ''' of floats written.
        ''' </summary>
        Public Function GetAsInterleavedSamples(samples() As Single, firstChannel As Integer, channels As Integer) As Integer
            Dim inputs = InputBuffers
            If inputs Is Nothing OrElse inputs.Length = 0 Then Return 0
            Dim frames = SamplesPerBuffer
            If samples.Length < frames * channels Then Throw New ArgumentException("samples is too small for the buffer")
            Dim channelSamples = New Single(frames - 1) {}
            For c = 0 To channels - 1
                Dim index = Math.Max(0, Math.Min(firstChannel + c, inputs.Length - 1))
                AsioSamples.ToFloat(inputs(index), AsioSampleType, channelSamples, frames)
                For f = 0 To frames - 1
                    samples(f * channels + c) = channelSamples(f)
                Next
            Next
            Return frames * channels
        End Function
    End Class

    ''' <summary>Reads and writes one ASIO channel buffer in the driver's sample type.</summary>
    Friend Module AsioSamples

        Public Sub ToFloat(buffer As IntPtr, type As AsioSampleType, samples() As Single, frames As Integer)
            Select Case type
                Case AsioSampleType.Int32LSB
                    Dim raw = New Integer(frames - 1) {}
                    Marshal.Copy(buffer, raw, 0, frames)
                    For i = 0 To frames - 1 : samples(i) = CSng(raw(i) / 2147483648.0R) : Next
                Case AsioSampleType.Int16LSB
                    Dim raw = New Short(frames - 1) {}
                    Marshal.Copy(buffer, raw, 0, frames)
                    For i = 0 To frames - 1 : samples(i) = raw(i) / 32768.0F : Next
                Case AsioSampleType.Int24LSB
                    Dim raw = New Byte(frames * 3 - 1) {}
                    Marshal.Copy(buffer, raw, 0, frames * 3)
                    For i = 0 To frames - 1
                        Dim v = ((CInt(raw(i * 3)) << 8) Or (CInt(raw(i * 3 + 1)) << 16) Or (CInt(raw(i * 3 + 2)) << 24)) >> 8
                        samples(i) = v / 8388608.0F
                    Next
                Case AsioSampleType.Float32LSB
                    Marshal.Copy(buffer, samples, 0, frames)
                Case AsioSampleType.Float64LSB
                    Dim raw = New Double(frames - 1) {}
                    Marshal.Copy(buffer, raw, 0, frames)
                    For i = 0 To frames - 1 : samples(i) = CSng(raw(i)) : Next
                Case Else
                    Throw New NotSupportedException("ASIO sample type " & type.ToString() & " is not supported")
            End Select
        End Sub

        Public Sub FromFloat(samples() As Single, frames As Integer, type As AsioSampleType, buffer As IntPtr)
            Select Case type
                Case AsioSampleType.Int32LSB
                    Dim raw = New Integer(frames - 1) {}
                    For i = 0 To frames - 1 : raw(i) = CInt(Clip(samples(i)) * 2147483647.0R) : Next
                    Marshal.Copy(raw, 0, buffer, frames)
                Case AsioSampleType.Int16LSB
                    Dim raw = New Short(frames - 1) {}
                    For i = 0 To frames - 1 : raw(i) = CShort(Clip(samples(i)) * 32767.0F) : Next
                    Marshal.Copy(raw, 0, buffer, frames)
                Case AsioSampleType.Int24LSB
                    Dim raw = New Byte(frames * 3 - 1) {}
                    For i = 0 To frames - 1
                        Dim v = CInt(Clip(samples(i)) * 8388607.0F)
                        raw(i * 3) = CByte(v And &HFF) : raw(i * 3 + 1) = CByte((v >> 8) And &HFF) : raw(i * 3 + 2) = CByte((v >> 16) And &HFF)
                    Next
                    Marshal.Copy(raw, 0, buffer, frames * 3)
                Case AsioSampleType.Float32LSB
                    Marshal.Copy(samples, 0, buffer, frames)
                Case AsioSampleType.Float64LSB
                    Dim raw = New Double(frames - 1) {}
                    For i = 0 To frames - 1 : raw(i) = samples(i) : Next
                    Marshal.Copy(raw, 0, buffer, frames)
                Case Else
                    Throw New NotSupportedException("ASIO sample type " & type.ToString() & " is not supported")
            End Select
        End Sub

        Private Function Clip(v As Single) As Single
            If v > 1.0F Then Return 1.0F
            If v < -1.0F Then Return -1.0F
            Return v
        End Function
    End Module

    ''' <summary>
    ''' One ASIO driver through NAudio's AsioOut (Windows only: the drivers are found in the
    ''' registry). Adds start and pause events, buffer-switch events with AsioEventArgs, and
    ''' outputBufferStream, which plays a unit's output on two of the driver's output channels.
    ''' New() opens no driver; it serves GetDriverNames.
    ''' </summary>
    Public Class AsioOut
        Implements IDisposable

        Protected Shared ReadOnly log As ILog = LogManager.GetLogger(GetType(AsioOut))
        Protected asio As NAudio.Wave.AsioOut
        Private _samplesPerBuffer As Integer
        Private _sampleType As AsioSampleType
        Private _currentArgs As AsioAudioAvailableEventArgs

        Public Event AudioAvailable As EventHandler(Of AsioEventArgs)
        Public Event PlaybackStopped As EventHandler(Of StoppedEventArgs)
        Public Event PlaybackStart As EventHandler
        Public Event PlaybackPaused As EventHandler

        Public Sub New()
        End Sub

        Public Sub New(driverName As String)
            asio = New NAudio.Wave.AsioOut(driverName)
            AddHandler asio.AudioAvailable, AddressOf OnAudioAvailable
            AddHandler asio.PlaybackStopped, AddressOf OnPlaybackStopped
        End Sub

        ''' <summary>The installed ASIO drivers; none where there is no ASIO (or no registry).</summary>
        Public Shared Function GetDriverNames() As String()
            Try
                Return NAudio.Wave.AsioOut.GetDriverNames()
            Catch ex As Exception
                log.Debug("No ASIO drivers: " & ex.Message)
                Return New String() {}
            End Try
        End Function

        Private ReadOnly Property Driver As NAudio.Wave.AsioOut
            Get
                If asio Is Nothing Then Throw New InvalidOperationException("No ASIO driver is open")
                Return asio
            End Get
        End Property

        Public ReadOnly Property DriverName As String
            Get
                Return Driver.DriverName
            End Get
        End Property
        Public Property ChannelOffset As Integer
            Get
                Return Driver.ChannelOffset
            End Get
            Set(value As Integer)
                Driver.ChannelOffset = value
            End Set
        End Property
        Public Property InputChannelOffset As Integer
            Get
                Return Driver.InputChannelOffset
            End Get
            Set(value As Integer)
                Driver.InputChannelOffset = value
            End Set
        End Property
        Public ReadOnly Property DriverInputChannelCount As Integer
            Get
                Return Driver.DriverInputChannelCount
            End Get
        End Property
        Public ReadOnly Property DriverOutputChannelCount As Integer
            Get
                Return Driver.DriverOutputChannelCount
            End Get
        End Property
        Public ReadOnly Property PlaybackState As PlaybackState
            Get
                If asio Is Nothing Then Return PlaybackState.Stopped
                Return asio.PlaybackState
            End Get
        End Property
        Public ReadOnly Property FramesPerBuffer As Integer
            Get
                Return Driver.FramesPerBuffer
            End Get
        End Property

        Public Function AsioInputChannelName(channel As Integer) As String
            Return Driver.AsioInputChannelName(channel)
        End Function

        Public Function AsioOutputChannelName(channel As Integer) As String
            Return Driver.AsioOutputChannelName(channel)
        End Function

        ''' <summary>
        ''' Opens recordChannels inputs at sampleRate; with a provider its audio also plays on the
        ''' outputs, without one the outputs are left to outputBufferStream.
        ''' </summary>
        Public Sub InitRecordAndPlayback(provider As IWaveProvider, recordChannels As Integer, sampleRate As Integer)
            Driver.InitRecordAndPlayback(provider, recordChannels, sampleRate)
        End Sub

        Public Sub Play()
            Driver.Play()
            RaiseEvent PlaybackStart(Me, EventArgs.Empty)
        End Sub

        Public Sub [Stop]()
            If asio IsNot Nothing Then asio.Stop()
        End Sub

        Public Sub Pause()
            Driver.Pause()
            RaiseEvent PlaybackPaused(Me, EventArgs.Empty)
        End Sub

        Private Sub OnAudioAvailable(sender As Object, e As AsioAudioAvailableEventArgs)
            _samplesPerBuffer = e.SamplesPerBuffer
            _sampleType = e.AsioSampleType
            _currentArgs = e
            Try
                RaiseEvent AudioAvailable(Me, New AsioEventArgs(e))
            Finally
                _currentArgs = Nothing
            End Try
        End Sub

        Private Sub OnPlaybackStopped(sender As Object, e As StoppedEventArgs)
            RaiseEvent PlaybackStopped(Me, e)
        End Sub

        ''' <summary>
        ''' Reads one buffer's worth of stereo audio from provider (32-bit float or 16-bit PCM) and
        ''' writes it to output channels offset and offset + 1 of the current buffer switch.
        ''' </summary>
        Public Sub outputBufferStream(provider As IWaveProvider, outputBuffers() As IntPtr, offset As Integer)
            If provider Is Nothing OrElse outputBuffers Is Nothing OrElse _samplesPerBuffer = 0 Then Return
            Dim frames = _samplesPerBuffer
            Dim fmt = provider.WaveFormat
            Dim channels = fmt.Channels
            Dim sampleBytes = fmt.BitsPerSample \ 8
            Dim bytes = New Byte(frames * channels * sampleBytes - 1) {}
            Dim got = provider.Read(bytes, 0, bytes.Length)
            If got < bytes.Length Then Array.Clear(bytes, got, bytes.Length - got)
            Dim interleaved = New Single(frames * channels - 1) {}
            If fmt.Encoding = WaveFormatEncoding.IeeeFloat Then
                System.Buffer.BlockCopy(bytes, 0, interleaved, 0, bytes.Length)
            ElseIf sampleBytes = 2 Then
                For i = 0 To interleaved.Length - 1
                    interleaved(i) = BitConverter.ToInt16(bytes, i * 2) / 32768.0F
                Next
            Else
                Throw New NotSupportedException("ASIO output needs float or 16-bit PCM")
            End If
            Dim channel = New Single(frames - 1) {}
            For c = 0 To 1
                Dim target = offset + c
                If target < 0 OrElse target >= outputBuffers.Length Then Continue For
                Dim source = Math.Min(c, channels - 1)
                For f = 0 To frames - 1
                    channel(f) = interleaved(f * channels + source)
                Next
                AsioSamples.FromFloat(channel, frames, _sampleType, outputBuffers(target))
            Next
            If _currentArgs IsNot Nothing Then _currentArgs.WrittenToOutputBuffers = True
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If asio IsNot Nothing Then
                RemoveHandler asio.AudioAvailable, AddressOf OnAudioAvailable
                RemoveHandler asio.PlaybackStopped, AddressOf OnPlaybackStopped
                asio.Dispose()
                asio = Nothing
            End If
        End Sub
    End Class

    ''' <summary>The driver class that ccAsioOut opens once per installed ASIO driver.</summary>
    Public Class ccsAsioOutDriver
        Inherits AsioOut

        Public Sub New()
            MyBase.New()
        End Sub

        Public Sub New(driverName As String)
            MyBase.New(driverName)
        End Sub
    End Class

End Namespace

''' <summary>The delay buffer under the name the HLS packager file uses (CleanStreamService.memoryBufferProvider).</summary>
Public Class memoryBufferProvider
    Inherits ccsAsio.memoryBufferProvider

    Public Sub New(format As WaveFormat, bufferDuration As TimeSpan, delay As Integer)
        MyBase.New(format, bufferDuration, delay)
    End Sub
End Class
