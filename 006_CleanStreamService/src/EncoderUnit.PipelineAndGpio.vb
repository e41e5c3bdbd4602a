' Builds the unit's audio pipeline and sends its GPIO-style status signals out. Audio runs from a
' buffered input provider, through StereoTool when the processor is on, into a post-stream
' provider. That provider then goes through an optional fingerprint stage into the post-delay
' meter. Each post-stream block is turned into 16-bit PCM for the web encoders, HLS, RTMP and
' Icecast, while AsioTimerUpdate separately clocks the packagers that are not internally
' triggered. Status changes leave as UpdateWS (SLIO lines), UpdateEmber and UpdateAxia (GPI and
' CFG lines) events. Pulses send the active level first and use a timer to send the release level
' later. Option Compare Text makes every `=` and `<>` on strings in this file a case-insensitive
' text comparison, though String.Equals calls stay ordinal.
Option Compare Text
Imports System.Collections.Generic
Imports System.Dynamic
Imports System.Reflection
Imports System.Threading
Imports System.Web
Imports CleanStreamService.AudioLevel
Imports CleanStreamService.EncoderUnit.AudioOutputMode
Imports EmberLib
Imports EmberLib.Framing
Imports log4net
Imports MulticastReceiver
Imports NAudio
Imports NAudio.Codecs
Imports NAudio.CoreAudioApi
Imports NAudio.Dmo.Effect
Imports NAudio.Wave
Imports ccsAsio
Imports LiteDB
Imports System.Net.WebSockets
Imports System.Web.WebSockets
Imports Websocket.Client
Imports Newtonsoft.Json
Imports CleanStreamPrototypes
Imports CleanStreamPrototypes.Prototypes
Imports System.Runtime.Remoting.Channels
Imports System.Net.Sockets
Imports System.Configuration.Assemblies
Imports StereoToolWrapper
Imports NAudio.Wave.SampleProviders
Imports RTPAudioReceiver
Imports HttpMultipartParser
Imports RTPAudio
Imports System.Drawing.Text
Imports System.IO
Imports System.Net
Imports System.Timers
Imports HLS

Partial Public Class EncoderUnit : Implements IAudioDevice

    ''' <summary>
    ''' Tries three matches in order and stops at the first hit: an exact device ID, then a friendly
    ''' name equal to the trimmed stored name, then a friendly name that starts with it. For
    ''' example, a stored name of "Speakers " is trimmed to "Speakers" and matches a device named
    ''' "Speakers (USB Audio)" through the third test. A null or empty list, or empty values for
    ''' both ID and name, give False.
    ''' </summary>
    Private Shared Function MatchWasapiDevice(devices As List(Of MMDevice), deviceId As String, friendlyName As String) As Boolean
        If devices Is Nothing OrElse devices.Count = 0 Then Return False

        ' Exact match by DeviceId
        If Not String.IsNullOrEmpty(deviceId) AndAlso devices.Any(Function(d) d.ID = deviceId) Then
            Return True
        End If

        ' Fallback match by FriendlyName (case-insensitive, relaxed)
        If Not String.IsNullOrEmpty(friendlyName) Then
            ' Only the stored name is trimmed; device names are compared exactly as the devices
            ' report them.
            Dim name = friendlyName.Trim()
            If devices.Any(Function(d) String.Equals(d.FriendlyName, name, StringComparison.OrdinalIgnoreCase)) Then
                Return True
            End If
            ' Relaxed: device friendly name starts with the stored name
            If devices.Any(Function(d) d.FriendlyName.StartsWith(name, StringComparison.OrdinalIgnoreCase)) Then
                Return True
            End If
        End If

        Return False
    End Function
    ''' <summary>
    ''' The byte count is passed on unchanged to every enabled packager whose InternallyTriggered
    ''' flag is off; packagers with the flag on are skipped here. The diagnostic counters are
    ''' updated before the Try, so a call that fails is still counted.
    ''' </summary>
    Public Sub AsioTimerUpdate(ByVal bytes As Integer)
        DiagAsioTimerCalls += 1
        DiagAsioTimerBytes += bytes
        DiagAsioTimerLastUtc = DateTime.UtcNow
        ' An exception from any packager is logged and not rethrown, so the packagers after it
        ' miss this tick.
        Try
            ' Feed RTMP packagers directly from ASIO timer thread.
            ' Players without WebAudio use RTMP for playback; keeping this independent
            ' from post-stream processor ensures Delay Time still drives playout pacing.
            If RTMPPackageManagers IsNot Nothing Then
                ' A VB For loop reads the upper bound once, so Count is taken at loop start.
                For i As Integer = 0 To RTMPPackageManagers.Count - 1
                    Dim rtmpPackageManager = RTMPPackageManagers.Item(i)
                    If rtmpPackageManager IsNot Nothing AndAlso rtmpPackageManager.rtmpPackager IsNot Nothing Then
                        If Not rtmpPackageManager.rtmpPackager.InternallyTriggered AndAlso rtmpPackageManager.rtmpPackager.Enabled Then
                            rtmpPackageManager.rtmpPackager.EncodeBytes(bytes)
                        End If
                    End If
                Next
            End If

            If IcecastPackageManagers IsNot Nothing Then
                For i As Integer = 0 To IcecastPackageManagers.Count - 1
                    Dim icecastPackageManager = IcecastPackageManagers.Item(i)
                    If icecastPackageManager IsNot Nothing AndAlso icecastPackageManager.icecastPackager IsNot Nothing Then
                        If Not icecastPackageManager.icecastPackager.InternallyTriggered AndAlso icecastPackageManager.icecastPackager.Enabled Then
                            icecastPackageManager.icecastPackager.EncodeBytes(bytes)
                        End If
                    End If
                Next
            End If

            ' HLS follows the same rule as the lists above: it must be enabled and not internally
            ' triggered.
            If HLSPackageManager IsNot Nothing AndAlso Not HLSPackageManager.InternallyTriggered AndAlso HLSPackageManager.Enabled Then
                HLSPackageManager.EncodeBytes(bytes)
            End If
        Catch ex As Exception
            logger?.Error("Player_" & playerid & " AsioTimerUpdate error: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Converts the peak of each channel into a meter value between MinDb and MaxDb. Only channel 0
    ''' is checked for NaN, yet index 1 is read as well. This relies on a stereo stream, which every
    ''' format OpenAudioDevicesBase sets provides.
    ''' </summary>
    Private Sub PostDelayMeter(ByVal sender As Object, ByVal e As StreamVolumeEventArgs)
        If e.MaxSampleValues IsNot Nothing AndAlso Not Double.IsNaN(e.MaxSampleValues(0)) Then
            outLeftDB = Helpers.GetMeterValue(e.MaxSampleValues(0), MinDb, MaxDb)
            outRightDB = Helpers.GetMeterValue(e.MaxSampleValues(1), MinDb, MaxDb)
        End If
    End Sub
    ''' <summary>
    ''' Converts each post-stream block to 16-bit PCM. It goes to the post-delay encoder in all
    ''' cases, and to the 48 kHz 16-bit stereo HLS buffer and the RTMP and Icecast packagers only
    ''' when the processor is on.
    ''' </summary>
    Private Sub waveout_DataAvailable(ByVal sender As Object, ByVal e As WaveInEventArgs)
        Dim pcm16Buffer As Byte()
        Dim pcm16Bytes As Integer
        DiagWaveOutDataAvailableCalls += 1
        DiagPostStreamingBytes += e.BytesRecorded
        'Send data
        Dim pcm16Length As Integer
        ' Float samples take 4 bytes and PCM16 samples take 2, so 32-bit input halves in size. For
        ' example, 3840 bytes of float (480 stereo frames) become 1920 bytes of PCM16.
        If _globalWaveFormat.BitsPerSample = 32 Then
            pcm16Length = e.BytesRecorded / 2
        Else
            pcm16Length = e.BytesRecorded
        End If

        ' The buffer is sized exactly; a zero length gives ReDim(-1), which is an empty array.
        ReDim pcm16Buffer(pcm16Length - 1)
        pcm16Bytes = 0

        If _globalWaveFormat.BitsPerSample = 32 Then
            ' The float block is written into the half-size buffer, and the byte count reported
            ' onward is halved to match.
            Convertors.FloattoWave16(e.Buffer, pcm16Buffer, 0, e.BytesRecorded)
            pcm16Bytes = e.BytesRecorded / 2
        ElseIf _globalWaveFormat.BitsPerSample = 16 Then
            ' 16-bit input is already in the target format and is copied unchanged.
            Array.Copy(e.Buffer, pcm16Buffer, e.BytesRecorded)
            pcm16Bytes = e.BytesRecorded
        End If

        ' For a bit depth other than 16 or 32, pcm16Bytes stays 0 and an empty block is passed on.
        If postdelayencoder IsNot Nothing Then postdelayencoder.AddSamples(New Object, New WaveInEventArgs(pcm16Buffer, pcm16Bytes))

        If _processorEnabled Then
            ' The HLS counters record every add. Because OpenAudioDevicesBase creates HLSBuffer
            ' with DiscardOnBufferOverflow, bytes beyond the buffer's capacity are dropped rather
            ' than raising an error when its reader falls behind.
            If HLSBuffer IsNot Nothing Then
                HLSBuffer.AddSamples(pcm16Buffer, 0, pcm16Bytes)
                DiagHlsBufferAddCalls += 1
                DiagHlsBufferBytesAdded += pcm16Bytes
                DiagHlsBufferLastAddUtc = DateTime.UtcNow
            End If
            ' Every RTMP and Icecast manager receives the same buffer instance and count, in list
            ' order.
            RTMPPackageManagers.ForEach(
                    Sub(this)
                        this.AddSamples(pcm16Buffer, 0, pcm16Bytes)
                    End Sub
                )

            IcecastPackageManagers.ForEach(
                Sub(this)
                    this.AddSamples(pcm16Buffer, 0, pcm16Bytes)
                End Sub
            )
        End If
    End Sub
    ''' <summary>
    ''' Detaches and disposes any existing RTP receiver first, so the old one no longer feeds
    ''' waveInEvent_DataAvailable. Success needs CreateRTPIn to return True and _waveIn to be
    ''' exactly an RTPAudioReceiver; the GetType comparison matches the exact type only, not a
    ''' subclass. True is returned only after recording has started.
    ''' </summary>
    Public Function OpenAudioDevicesRTP() As Boolean
        If _waveIn IsNot Nothing AndAlso _waveIn.GetType = GetType(RTPAudio.RTPAudioReceiver) Then
            RemoveHandler TryCast(_waveIn, RTPAudio.RTPAudioReceiver).DataAvailable, AddressOf waveInEvent_DataAvailable
            TryCast(_waveIn, RTPAudio.RTPAudioReceiver).Dispose()
        End If

        If CreateRTPIn() AndAlso _waveIn IsNot Nothing AndAlso _waveIn.GetType = GetType(RTPAudio.RTPAudioReceiver) Then
            Dim waveIn = TryCast(_waveIn, RTPAudio.RTPAudioReceiver)
            waveIn.StartRecording()
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Only builds the ASIO input from the "friendlyname" and "inputname" settings and assigns it
    ''' to AudioInput; this method itself starts nothing.
    ''' </summary>
    Public Sub OpenAudioDevicesASIO()
        Dim audio = New AudioInputASIO() With {
            .FriendlyName = AudioInputSettings("friendlyname"),
            .InputName = AudioInputSettings("inputname")
        }
        AudioInput = audio
    End Sub

    ''' <summary>
    ''' Sets the working format, keeps or creates the web encoders and HLS buffer, then builds the
    ''' chain in order. Returns True only when every stage was built; any failure or exception runs
    ''' CleanupDevices(False) and returns False.
    ''' </summary>
    Public Function OpenAudioDevicesBase() As Boolean
        Try
            Dim pipelineBuilt As Boolean = False
            ' Every listed mode selects 48 kHz stereo IEEE float. If the mode is none of these
            ' five, the format set by an earlier call is kept.
            If WaveOutMode = WaveOutputMode.ASIO Then
                _globalWaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)
            ElseIf WaveOutMode = WaveOutputMode.DirectSoundOut Then
                _globalWaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)
            ElseIf WaveOutMode = WaveOutputMode.RTP Then
                _globalWaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)
            ElseIf WaveOutMode = WaveOutputMode.WASAPI Then
                _globalWaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)
            ElseIf WaveOutMode = WaveOutputMode.WaveOut Then
                ' WAVEIN records PCM16, which waveIn_DataAvailable turns into float.
                _globalWaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)
            End If
            ' A reopen after CleanupDevices (processor switched on or off) makes the web encoders again.
            If predelayencoder Is Nothing Then predelayencoder = New webencoder(New WaveFormat(48000, 16, 2), LAMEPreset.V9, defaultEncodingRate)
            ' Both web encoders and the HLS buffer use 48 kHz 16-bit stereo, which is the format
            ' waveout_DataAvailable produces.
            If postdelayencoder Is Nothing Then postdelayencoder = New webencoder(New WaveFormat(48000, 16, 2), LAMEPreset.V9, defaultEncodingRate)
            ' The HLS buffer is replaced on every call, while existing encoders and the package
            ' manager are kept.
            HLSBuffer = New BufferedWaveProvider(New WaveFormat(48000, 16, 2)) With {.DiscardOnBufferOverflow = True}

            ' Spaces in the unit name become underscores, so "Studio A" is passed as "Studio_A".
            If HLSPackageManager Is Nothing Then LoadPackageManager(EncoderUnitName.Replace(" ", "_"), 5, 10)
            ' Init runs on every open so the kept manager reads from the HLS buffer just created.
            HLSPackageManager.Init(HLSBuffer)
            ' The order matters: the processor reads the buffered provider, the post-stream
            ' provider reads the processor, and the meter reads the post-stream provider (through
            ' the fingerprint provider when the unit has assets). HLS playback starts only when all
            ' succeed; any failure cleans up and returns False.
            If CreateBufferedWaveProvider(_globalWaveFormat) Then
                If CreateStereoTool() Then
                    ' AndAlso keeps the order: the fingerprint provider is only built once the
                    ' post-stream provider exists, because it reads from it.
                    If CreatePostStreamingProvider() AndAlso CreateFingerPrintProvider() Then
                        ' The meter reads from the fingerprint provider when one exists; with no
                        ' assets it reads the post-stream provider directly.
                        If CreatePostDelayMeter(If(FingerPrintProvider Is Nothing, PostStreamingProvider, FingerPrintProvider.ToWaveProvider())) Then
                            HLSPackageManager.Play()
                            pipelineBuilt = True
                        End If
                    End If
                End If
            End If

            If pipelineBuilt = False Then
                CleanupDevices(False)
                Console.WriteLine("Opening Audio Device Failed")
                Return False
            End If
        Catch ex As FileNotFoundException
            ' A missing file is logged only at Debug level, unlike other exceptions, but is
            ' cleaned up the same way.
            logger.Debug(ex)
            CleanupDevices(False)
            Return False
        Catch ex As Exception
            logger.Error("Player_" & playerid & " OpenAudioDevicesBase failed - " & ex.Message)
            CleanupDevices(False)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' With fingerprint assets the unit puts a FingerPrintingSampleProvider between the
    ''' post-stream provider and the meter, holding every asset's hash; without assets there is
    ''' none. A provider made before is stopped first.
    ''' </summary>
    Public Function CreateFingerPrintProvider()
        Try
            ' The handler is detached before disposal so a disposed provider cannot call
            ' FingerPrintMatched.
            If FingerPrintProvider IsNot Nothing Then
                RemoveHandler FingerPrintProvider.FingerPrintMatched, AddressOf FingerPrintMatched
                FingerPrintProvider.Dispose()
                FingerPrintProvider = Nothing
            End If
            ' With no assets the method succeeds and leaves FingerPrintProvider as Nothing.
            If fingerprintlist.Count = 0 Then Return True
            FingerPrintProvider = New FingerPrintIdentifier.FingerPrintingSampleProvider()
            ' Reads from the current PostStreamingProvider, so this must run after
            ' CreatePostStreamingProvider.
            FingerPrintProvider.Init(PostStreamingProvider)
            fingerprintlist.ForEach(Sub(asset) FingerPrintProvider.AddFingerPrint(asset.hash))
            AddHandler FingerPrintProvider.FingerPrintMatched, AddressOf FingerPrintMatched
        Catch ex As Exception
            logger.Error("Player_" & playerid & " CreateFingerPrintProvider failed - " & ex.Message)
            Return False
        End Try
        logger.Debug("Player_" & playerid & " Create FingerPrintProvider")
        Return True
    End Function

    ''' <summary>
    ''' Declared without an As clause, so it returns a boxed Boolean as Object, like
    ''' CreateFingerPrintProvider. The old provider's handler is removed so it stops calling
    ''' waveout_DataAvailable; the old provider is not disposed here.
    ''' </summary>
    Public Function CreatePostStreamingProvider()
        Try
            If PostStreamingProvider IsNot Nothing Then
                RemoveHandler PostStreamingProvider.DataAvailable, AddressOf waveout_DataAvailable
            End If
            If _processorEnabled Then
                ' With the processor on, a 16-bit format lets StereoTool serve as the source
                ' directly. Any other depth wraps it with ToWaveProvider.
                If _globalWaveFormat.BitsPerSample = 16 Then
                    PostStreamingProvider = New PostStreamingProvider(StereoTool, logger)
                Else
                    PostStreamingProvider = New PostStreamingProvider(StereoTool.ToWaveProvider(), logger)
                End If

            Else
                ' With the processor off, StereoTool is bypassed and the provider reads AsioBuffer
                ' directly.
                PostStreamingProvider = New PostStreamingProvider(AsioBuffer, logger)
            End If

            AddHandler PostStreamingProvider.DataAvailable, AddressOf waveout_DataAvailable

        Catch ex As Exception
            logger.Info("Opening Post Streaming provider failed -" & ex.Message)
            Return False
        End Try

        Return True
    End Function
    'selects a random port number outside of the well known port numbers above 
    Public Function GetRandomAvailablePort(Optional minPort As Integer = 49152, Optional maxPort As Integer = 65535) As Integer
        Dim tries As Integer = 0
        While tries < 50
            Dim port As Integer = _rand.Next(minPort, maxPort)
            If IsPortAvailable(port) Then
                Return port
            End If
            tries += 1
        End While
        Throw New Exception("No available port found in range.")
    End Function

    ' Function to check if a port is available
    Private Function IsPortAvailable(port As Integer) As Boolean
        Try
            Dim listener As New TcpListener(IPAddress.Loopback, port)
            listener.Start()
            listener.Stop()
            Return True
        Catch ex As SocketException
            Return False
        End Try
    End Function
    Public Function CreateStereoTool() As Boolean
        ' `And` evaluates both sides, which is harmless here since both are plain Booleans.
        ' StereoTool is created once; later opens with the processor on only point it at the new
        ' AsioBuffer. With the processor off nothing happens, and the method returns True.
        If _processorEnabled And StereoTool Is Nothing Then
            Try
                ' The preset path is joined with no separator after "\presets", so any separator
                ' must come from PresetSelected. The web port is random and the whitelist allows
                ' only loopback.
                StereoTool = New StereoToolSampleProvider(_globalWaveFormat, AsioBuffer, stereotoolLicence) With {
                    .preset = My.Application.Info.DirectoryPath & "\presets" & PresetSelected & ".sts",
                    .webenable = encoderProcessWebEnable,
                    .WebPort = GetRandomAvailablePort(),
                    .whitelist = "127.0.0.1/32",
                    .presetPrefix = playerid.ToString
                }
                StereoTool.LoadStereoTool()

                ' The handler is attached only when StereoTool is created, so reopening never adds
                ' a second ProcessorOptionsChanged subscription.
                AddHandler StereoTool.OnStereoToolChanged, Sub()
                                                               ProcessorOptionsChanged()
                                                           End Sub

            Catch ex As Exception
                logger.Error("Player_" & playerid & " CreateStereoTool failed - " & ex.Message)
                Return False
            End Try

        ElseIf _processorEnabled And StereoTool IsNot Nothing Then
            StereoTool.ChangeSource(AsioBuffer)
        End If
        Return True
    End Function

    Public Sub AddSamples(buffer() As Byte, count As Integer) Implements IAudioDevice.AddSamples
        ' External samples are accepted only once the post-delay meter exists, which happens when
        ' the pipeline is built; before that they are dropped.
        If _postdelaymeter IsNot Nothing Then waveIn_DataAvailable(New Object, New WaveInEventArgs(buffer, count))
    End Sub

    Public Function GetOutput() As IWaveProvider Implements IAudioDevice.GetOutput
        ' Returns Nothing until the pipeline has been opened.
        If _postdelaymeter IsNot Nothing Then
            Return _postdelaymeter.ToWaveProvider()
        End If
        Return Nothing
    End Function
    Public Sub OpenAudioDevicesFromHttp()
        ' Full teardown before the rebuild. The input handler is attached only if the open
        ' succeeds.
        CleanupDevices(False)
        If OpenAudioDevices() Then
            AddAudioInHandler()
        End If
    End Sub

    ''' <summary>
    ''' setPulseWS calls this directly rather than waiting for Elapsed. The timer is stopped and
    ''' disposed, so its own tick never fires later.
    ''' </summary>
    Private Sub PulseWSTickHandler(sender As Object, e As EventArgs)
        Dim Timer As PulseWSTimer = DirectCast(sender, PulseWSTimer)
        Timer.Stop()

        SetPulseWSPorts(Timer.control)
        If (Timer IsNot Nothing) Then
            Timer.Dispose()
        End If
    End Sub
    Private Sub StaticWSTickHandler(sender As Object, e As EventArgs)
        Dim Timer As StaticWSTimer = DirectCast(sender, StaticWSTimer)
        Timer.Stop()
        SetStaticWSPorts(Timer.control, Timer.level)
        Timer.Dispose()
    End Sub

    ''' <summary>
    ''' Sends LVL:0 to release the pin that SetPulseWSPorts raised, then disposes the timer so the
    ''' release is sent once.
    ''' </summary>
    Private Sub WSTickHandler(sender As Object, e As EventArgs)
        Dim timer As WSGPIOTimer = DirectCast(sender, WSGPIOTimer)
        RaiseEvent UpdateWS("<SLIO:" & timer.statusPort.Port & "|LVL:0>" & vbCrLf, timer.statusPort.Server)
        timer.Dispose()
    End Sub
    Private Sub SendWSStatus(ByVal ports As List(Of WSStatus), ByVal ctl As AxiaStatus.Status, Optional ByVal stopped As Boolean = False)
        Select Case ctl
            Case AxiaStatus.Status.playbackstopped
                SetWSPlayBackStopped(ports, stopped)
        End Select

    End Sub


    ''' <summary>
    ''' A port matches when the enum name of its StatusObj equals the control type's name (ordinal
    ''' String.Equals) and its server equals the control's server. The reflection helper reads
    ''' StatusObj by name. All LVL:1 lines go out first; only then are the 200 ms release timers
    ''' started.
    ''' </summary>
    Private Sub SetPulseWSPorts(control As WSControl)
        Dim GPITimers As List(Of WSGPIOTimer) = New List(Of WSGPIOTimer)
        For i As Integer = 0 To WSStatusPorts.Count - 1
            Dim status = CType(Helpers.GetPropertyValue(WSStatusPorts(i), "StatusObj"), AxiaStatus.Status)

            Dim statusName = System.Enum.GetName(GetType(AxiaStatus.Status), status)
            Dim controlName = System.Enum.GetName(GetType(AxiaControl.ControlType), control.type)

            If statusName.Equals(controlName) AndAlso control.Server = WSStatusPorts(i).Server Then
                ' Simulate Pusing the pin 
                Dim gpioTimer As New WSGPIOTimer(WSStatusPorts(i))
                AddHandler gpioTimer.Elapsed, AddressOf WSTickHandler
                gpioTimer.Interval = 200
                GPITimers.Add(gpioTimer)
            End If
        Next
        For i As Integer = 0 To GPITimers.Count - 1
            RaiseEvent UpdateWS("<SLIO:" & GPITimers.Item(i).statusPort.Port & "|LVL:1>" & vbCrLf, GPITimers.Item(i).statusPort.Server)
            GPITimers.Item(i).Start()
        Next
    End Sub

    Private Sub SetStaticWSPorts(control As WSControl, level As Boolean)
        For i As Integer = 0 To WSStatusPorts.Count - 1
            Dim status = CType(Helpers.GetPropertyValue(WSStatusPorts(i), "StatusObj"), AxiaStatus.Status)
            Dim statusName = System.Enum.GetName(GetType(AxiaStatus.Status), status)
            Dim controlName = System.Enum.GetName(GetType(AxiaControl.ControlType), control.type)

            If statusName.Equals(controlName) AndAlso WSStatusPorts(i).Server = control.Server Then
                ' Simulate Pusing the pin 
                RaiseEvent UpdateWS("<SLIO:" & WSStatusPorts(i).Port & "|LVL:" & If(level = True, "1", "0") & ">" & vbCrLf, WSStatusPorts(i).Server)
            End If
        Next 'End Status Loop
    End Sub

    ''' <summary>
    ''' Returns "1" when the two values differ by less than 5 in either direction, and "0"
    ''' otherwise. For example, 48 and 50 differ by 2 and give "1"; 40 and 50 differ by 10 and give
    ''' "0".
    ''' </summary>
    Private Function GetWSPinDelayTimeValue(ByVal timepercentage As Integer, ByVal delaytime As Integer) As String
        Dim delay As Integer = delaytime - timepercentage
        If delay < 0 Then
            delay = delay * -1
        End If
        If delay < 5 Then
            Return "1"
        Else
            Return "0"
        End If
    End Function

    ''' <summary>
    ''' Each port whose status is playbackstopped gets LVL:1 when stopped and LVL:0 otherwise.
    ''' </summary>
    Private Sub SetWSPlayBackStopped(ByVal ports As List(Of WSStatus), ByVal stopped As Boolean)
        Dim GPITimers As List(Of WSGPIOTimer) = New List(Of WSGPIOTimer)

        For i As Integer = 0 To ports.Count - 1
            Dim status = ports(i).StatusObj

            Select Case status
                Case AxiaStatus.Status.playbackstopped
                    RaiseEvent UpdateWS("<SLIO:" & ports(i)._port & "|LVL:" & If(stopped = True, "1", "0") & ">" & vbCrLf, ports(i).Server)
            End Select
        Next 'End Status Loop

        For i As Integer = 0 To GPITimers.Count - 1
            RaiseEvent UpdateWS("<SLIO:" & GPITimers.Item(i).statusPort.Port & "|LVL:1>" & vbCrLf, GPITimers.Item(i).statusPort.Server)
            GPITimers.Item(i).Start()
        Next
    End Sub

    ''' <summary>
    ''' The timer is used only as a carrier for the control and level. The handler is invoked
    ''' directly, so the level is sent synchronously, and the timer is disposed without ever
    ''' starting.
    ''' </summary>
    Public Sub setWSStaticGPIO(control As WSControl, level As Boolean)
        Dim timer As New StaticWSTimer(control, level)
        AddHandler timer.Elapsed, AddressOf StaticWSTickHandler
        StaticWSTickHandler(timer, New EventArgs)
    End Sub

    Public Sub setPulseWS(control As WSControl)
        Dim timer As New PulseWSTimer(control)
        AddHandler timer.Elapsed, AddressOf PulseWSTickHandler
        PulseWSTickHandler(timer, New EventArgs)
    End Sub

    ''' <summary>
    ''' Maps the control to the status of the same name. Enum.Parse throws if no such status exists.
    ''' A True is sent at once and a one-shot 200 ms timer sends False, which forms the pulse.
    ''' </summary>
    Private Sub SetPulseEmberPorts(control As AxiaControl.ControlType)
        Dim controlName As String = System.Enum.GetName(GetType(AxiaControl.ControlType), control)
        Dim status As AxiaStatus.Status = DirectCast([Enum].Parse(GetType(AxiaStatus.Status), controlName), AxiaStatus.Status)
        RaiseEvent UpdateEmber(playerid, status, True)

        Dim timer As New Timers.Timer

        AddHandler timer.Elapsed, Sub(sender As Object, e As System.Timers.ElapsedEventArgs)
                                      RaiseEvent UpdateEmber(playerid, status, False)
                                  End Sub
        timer.Interval = 200
        timer.AutoReset = False
        timer.Start()
    End Sub
    Private Sub SetStaticEmberPorts(ByVal control As AxiaControl.ControlType, ByVal level As Integer)

        Dim controlName As String = System.Enum.GetName(GetType(AxiaControl.ControlType), control)
        Dim status As AxiaStatus.Status = DirectCast([Enum].Parse(GetType(AxiaStatus.Status), controlName), AxiaStatus.Status)
        ' Only a level of 76 turns the state on; every other value, zero included, sends false.
        RaiseEvent UpdateEmber(playerid, status, If(level = 76, True, False))

    End Sub
    ''' <summary>
    ''' Stops, applies and disposes, so each StaticGPIOTimer acts at most once.
    ''' </summary>
    Private Sub EmberPlusStaticGPIOTickHandler(sender As Object, e As EventArgs)
        Dim timer As StaticGPIOTimer = DirectCast(sender, StaticGPIOTimer)
        timer.Stop()
        SetStaticEmberPorts(timer.control, timer.level)
        timer.Dispose()
    End Sub

    Private Sub EmberPlusPulseGPIOTickHandler(sender As Object, e As EventArgs)
        Dim Timer As PulseGPIOTimer = DirectCast(sender, PulseGPIOTimer)
        Timer.Stop()

        SetPulseEmberPorts(Timer.control)
        Timer.Dispose()
    End Sub
    ''' <summary>
    ''' Only playbackstopped is acted on; every other status is ignored.
    ''' </summary>
    Private Sub SendEmberStatus(ByVal ctl As AxiaStatus.Status, Optional ByVal stopped As Boolean = False)
        Select Case ctl
            Case AxiaStatus.Status.playbackstopped
                SetEmberPlayBackStopped(stopped)
        End Select

    End Sub

    Private Sub SetEmberPlayBackStopped(ByVal stopped As Boolean)
        RaiseEvent UpdateEmber(playerid, AxiaStatus.Status.playbackstopped, stopped)
        ' Simulate Pusing the pin 
    End Sub

    ''' <summary>
    ''' Like the WS variants, this calls the handler immediately instead of waiting for the timer.
    ''' </summary>
    Public Sub setStaticGPIOEmberPlus(control As AxiaControl.ControlType, ByVal level As Integer)
        Dim timer As New StaticGPIOTimer(control, level)
        AddHandler timer.Elapsed, AddressOf EmberPlusStaticGPIOTickHandler
        EmberPlusStaticGPIOTickHandler(timer, New EventArgs)
    End Sub
    Public Sub setPulseGPIOEmberPlus(control As AxiaControl.ControlType)
        Dim timer As New PulseGPIOTimer(control)
        AddHandler timer.Elapsed, AddressOf EmberPlusPulseGPIOTickHandler
        EmberPlusPulseGPIOTickHandler(timer, New EventArgs)

    End Sub
    ''' <summary>
    ''' Sends one `CFG GPO &lt;port&gt; SRCA:"&lt;snakeMode&gt;"` line, ending in CRLF, for every
    ''' control port.
    ''' </summary>
    Public Sub UpdateSnakeModeGPO()
        For i As Integer = 0 To ControlPorts.Count - 1
            RaiseEvent UpdateAxia("CFG GPO " & ControlPorts(i)._port & " SRCA:""" & ControlPorts(i).snakeMode & """" & vbCrLf)
        Next
    End Sub

    ''' <summary>
    ''' A 1 ms timer sets the named property on the target from a timer thread rather than the
    ''' caller's. The timer is also kept in commandtimerList.
    ''' </summary>
    Private Sub DelayedCommand(ByVal control As Object, ByVal prop As Object, ByVal value As Object)
        Dim timer As New DelayedCommandTimer(control, prop, value) With {
            .Interval = 1
        }
        AddHandler timer.Elapsed, AddressOf DelayedCommandTickHandlerData
        timer.Start()
        commandtimerList.Add(timer)

    End Sub

    Private Sub DelayedCommandTickHandlerData(ByVal sender As Object, ByVal e As EventArgs)
        Dim timer As DelayedCommandTimer = DirectCast(sender, DelayedCommandTimer)
        ' Looks the property up by name on the target's runtime type. If none is found nothing is
        ' set, but the timer is still disposed.
        Dim propinfo As PropertyInfo = timer.target.GetType().GetProperty(timer.prop)
        If (propinfo IsNot Nothing) Then
            propinfo.SetValue(timer.target, timer.val)
        End If
        timer.Dispose()
    End Sub

    ''' <summary>
    ''' Logs and applies the pulse without disposing the timer; SetPulseGpioPorts then creates its
    ''' own 300 ms release timers.
    ''' </summary>
    Private Sub PulseGPIOTickHandler(sender As Object, e As EventArgs)
        Dim timer As PulseGPIOTimer = DirectCast(sender, PulseGPIOTimer)
        timer.Stop()
        logger.Debug([DateTime].Now.ToLocalTime & " Pulse Gpio Timer Expired - " & [Enum].GetName(GetType(AxiaControl.ControlType), timer.control) & " Delay Time: " & timer.Interval.ToString)

        SetPulseGpioPorts(timer.control)
    End Sub
    Private Sub StaticGPIOTickHandler(sender As Object, e As EventArgs)
        Dim timer As StaticGPIOTimer = DirectCast(sender, StaticGPIOTimer)
        timer.Stop()
        SetStaticGpioPorts(timer.control, timer.level)
        logger.Debug([DateTime].Now.ToLocalTime & " Static Gpio Timer Expired - " & [Enum].GetName(GetType(AxiaControl.ControlType), timer.control) & " Delay Time: " & timer.Interval.ToString)

        timer.Dispose()
    End Sub

    Private Sub GPIOTickHandler(sender As Object, e As EventArgs)
        Dim timer As GPIOTimer = DirectCast(sender, GPIOTimer)
        ' Set gpio state
        timer.Stop()
        ' Declares six elements, but only the first five are filled. String.Join turns the Nothing
        ' sixth element into an empty string, so the mask is five characters. For example, pin 3
        ' gives "xxHxx".
        Dim val(5) As String

        For i As Integer = 1 To 5

            If (timer.pin = i) Then
                val(i - 1) = "H"
            Else
                val(i - 1) = "x"
            End If
        Next
        RaiseEvent UpdateAxia("GPI " & timer.port & " " & String.Join("", val) & vbCrLf)
        ' Simulate Pusing the Button
        timer.Dispose()

    End Sub

    Private Sub StartAxiaGPIOTimer()
        Try
            ' Exceptions from starting the timer are swallowed, since this runs on its own thread.
            If axiagpiotimer IsNot Nothing Then
                axiagpiotimer.Start()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Stops the lamp timer on the caller's thread, then starts it again from a new thread.
    ''' </summary>
    Private Sub UpdateAxiaGPIOLamps()
        If axiagpiotimer IsNot Nothing Then
            axiagpiotimer.Stop()
            Dim t As New Thread(New ThreadStart(AddressOf StartAxiaGPIOTimer)) 'creating thread 
            t.Start()
        End If
    End Sub
    ''' <summary>
    ''' For each status port, Pin1 to Pin5 are read by reflection. Pins whose status name equals the
    ''' control name get "L" and a 300 ms GPIOTimer; all other pins get "x". For example, matches on
    ''' Pin2 and Pin5 send "xLxxL", and each timer later sends its own "xHxxx" or "xxxxH". A port
    ''' with no match sends nothing. Elements 0 to 4 are reassigned for every port, so nothing
    ''' carries over between ports.
    ''' </summary>
    Private Sub SetPulseGpioPorts(control As AxiaControl.ControlType)
        Dim GPITimers As List(Of GPIOTimer) = New List(Of GPIOTimer)
        Dim val(5)
        For i As Integer = 0 To StatusPorts.Count - 1
            For j As Integer = 1 To 5

                Dim status = CType(Helpers.GetPropertyValue(StatusPorts(i), "Pin" & j), AxiaStatus.Status)

                Dim statusName = System.Enum.GetName(GetType(AxiaStatus.Status), status)
                Dim controlName = System.Enum.GetName(GetType(AxiaControl.ControlType), control)

                If statusName.Equals(controlName) Then
                    ' Simulate Pusing the pin 
                    val(j - 1) = "L"
                    Dim gpioTimer As New GPIOTimer(StatusPorts(i)._port, j) With {
                        .Interval = 300
                    }
                    AddHandler gpioTimer.Elapsed, AddressOf GPIOTickHandler
                    GPITimers.Add(gpioTimer)
                Else
                    val(j - 1) = "x"
                End If
            Next
            If (String.Join("", val) <> "xxxxx") Then
                RaiseEvent UpdateAxia("GPI " & StatusPorts(i)._port & " " & val(0) & val(1) & val(2) & val(3) & val(4) & vbCrLf)
            End If
        Next

        ' The timers are started only after every port's "L" line has been raised, so each release
        ' follows its press.
        GPITimers.ForEach(Sub(i) i.Start())
    End Sub

End Class
