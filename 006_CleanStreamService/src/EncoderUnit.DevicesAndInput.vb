' Captures audio from a WaveIn, WASAPI or RTP multicast source, creates the WASAPI monitor output,
' and pushes each captured buffer through the rest of the pipeline; it also sends GPIO status
' lines to Axia through the UpdateAxia event. The Create* functions fill the shared fields
' _waveIn, AsioBuffer and _waveOutBuffered, and waveIn_DataAvailable later uses them on every
' buffer. That handler converts WaveIn PCM16 to float, applies the channel mix, and feeds the
' delay buffer. It then sends PCM16 to the pre-delay encoder and to the RTMP, Icecast and HLS
' packagers, and moves the delayed audio from GetOutput into the monitor buffer. Option Compare
' Text makes the "=" and "<>" string comparisons here case-insensitive, including the endpoint ID
' lookups.
Option Compare Text

Imports System.IO
Imports System.Net
Imports System.Text.RegularExpressions
Imports CleanStreamPrototypes
Imports Icecast
Imports log4net
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports Newtonsoft.Json
Imports ccsAsio.AsioOut
Imports ccsAsio
Imports System.Threading
Imports MailKit
Imports MulticastReceiver
Imports ccsTimer
Imports HLS
Imports NAudio.MediaFoundation
Imports System.Net.Sockets
Imports ZettaAPI.AbstractionModel
Imports System.Timers
Imports RTPAudio

Partial Public Class EncoderUnit
    Implements IAudioDevice

    ''' <summary>
    ''' For every status port, pins whose configured status has the same enum name as the control
    ''' type get Chr(level), e.g. 76 gives "L" and 72 gives "H"; all other pins get "x". The two
    ''' enums are matched by name only, so a control type with no same-named status never sets a
    ''' pin.
    ''' </summary>
    Private Sub SetStaticGpioPorts(control As AxiaControl.ControlType, level As Integer)
        ' The array has six slots, but only indexes 0 to 4 are written. The sixth slot stays
        ' Nothing, which String.Join turns into an empty string, so the joined text is exactly
        ' five characters. Every pass overwrites all five pins, so values never carry over from
        ' one port to the next.
        Dim letter(5) As Object
        For i = 0 To StatusPorts.Count - 1
            For p = 1 To 5
                ' Each pin is read through a property named "Pin1" to "Pin5", so AxiaStatus must
                ' expose properties with exactly those names.
                Dim status = CType(Helpers.GetPropertyValue(StatusPorts(i), "Pin" & p), AxiaStatus.Status)
                Dim statusName = [Enum].GetName(GetType(AxiaStatus.Status), status)
                Dim controlName = [Enum].GetName(GetType(AxiaControl.ControlType), control)
                ' String.Equals is ordinal and case-sensitive, so Option Compare Text does not
                ' affect this match. GetName returns Nothing for a value that is not defined in
                ' the enum, and calling Equals on Nothing throws. Each pin must therefore hold a
                ' defined status.
                If statusName.Equals(controlName) Then
                    letter(p - 1) = Chr(level)
                Else
                    letter(p - 1) = "x"
                End If
            Next

            ' A port on which no pin matched produces "xxxxx" and sends nothing, so only ports
            ' that carry this status receive a GPI line.
            If String.Join("", letter) <> "xxxxx" Then
                ' Example: port 3 with a match only on Pin2 and level 76 sends "GPI 3 xLxxx"
                ' followed by CRLF.
                RaiseEvent UpdateAxia("GPI " & StatusPorts(i)._port & " " & letter(0) & letter(1) & letter(2) & letter(3) & letter(4) & vbCrLf)
            End If
        Next
    End Sub

    Public Sub UpdateAxiaPorts() Implements IAudioDevice.UpdateAxiaPorts


    End Sub

    ''' <summary>
    ''' Writes the playback-stopped state to one port: a pin configured as playbackstopped gets "L"
    ''' while stopped is True and "H" when it is False. Every other pin gets "x", so its current
    ''' state is left as it is.
    ''' </summary>
    Private Sub SetPlayBackStopped(ByVal port As AxiaStatus, ByVal stopped As Boolean)
        Dim letter(5) As Object
        For p = 1 To 5

            Select Case CType(Helpers.GetPropertyValue(port, "Pin" & p), AxiaStatus.Status)
                Case AxiaStatus.Status.playbackstopped
                    If stopped = True Then
                        letter(p - 1) = "L"
                    Else
                        letter(p - 1) = "H"
                    End If

                Case Else
                    letter(p - 1) = "x"
            End Select
        Next
        ' As in SetStaticGpioPorts, a port with no playbackstopped pin sends no line at all.
        If String.Join("", letter) <> "xxxxx" Then
            RaiseEvent UpdateAxia("GPI " & port._port & " " & letter(0) & letter(1) & letter(2) & letter(3) & letter(4) & vbCrLf)
        End If
    End Sub

    ''' <summary>
    ''' Returns, in their original order, the ports on which at least one of the five pins equals
    ''' ctl. An empty input list gives an empty result.
    ''' </summary>
    Private Function GetStatusPorts(ByVal ports As List(Of AxiaStatus), ctl As AxiaStatus.Status) As List(Of AxiaStatus)
        Dim lst As New List(Of AxiaStatus)
        For i As Integer = 0 To ports.Count - 1
            If ports(i)._pin1 = ctl Or ports(i)._pin2 = ctl Or ports(i)._pin3 = ctl Or ports(i)._pin4 = ctl Or ports(i)._pin5 = ctl Then
                lst.Add(ports(i))
            End If
        Next
        Return lst

    End Function

    ''' <summary>
    ''' The handler is wired to the timer's Elapsed event and is also called once at once, with the
    ''' timer as sender, so the first GPIO update does not wait for a tick.
    ''' </summary>
    Public Sub setStaticGPIO(control As AxiaControl.ControlType, level As Integer)
        Dim t As New StaticGPIOTimer(control, level)
        AddHandler t.Elapsed, New ElapsedEventHandler(AddressOf StaticGPIOTickHandler)
        StaticGPIOTickHandler(t, New EventArgs)
    End Sub

    ''' <summary>
    ''' Same pattern as setStaticGPIO: the first pulse step runs at once, and later steps come from
    ''' the timer's Elapsed event.
    ''' </summary>
    Public Sub setPulseGPIO(control As AxiaControl.ControlType)
        Dim t As New PulseGPIOTimer(control)
        AddHandler t.Elapsed, New ElapsedEventHandler(AddressOf PulseGPIOTickHandler)
        PulseGPIOTickHandler(t, New EventArgs)
    End Sub

    Public Sub DeleteGPOPort(port As Integer) Implements IAudioDevice.DeleteGPOPort
        ' The doubled quotes put an empty quoted source on the wire. For example, port 5 sends CFG
        ' GPO 5 SRCA:"" followed by CRLF, which clears that GPO's source.
        RaiseEvent UpdateAxia("CFG GPO " & port & " SRCA:""""" & vbCrLf)
    End Sub

    ''' <summary>
    ''' Only playbackstopped is handled, so any other ctl sends nothing. Ports are not filtered
    ''' first, because SetPlayBackStopped already skips ports without a matching pin.
    ''' </summary>
    Private Sub SendAxiaStatus(ByVal ports As List(Of AxiaStatus), ctl As AxiaStatus.Status, Optional stopped As Boolean = False)
        For i As Integer = 0 To ports.Count - 1
            Select Case ctl
                Case AxiaStatus.Status.playbackstopped
                    SetPlayBackStopped(ports(i), stopped)
            End Select
        Next
    End Sub
    ''' <summary>
    ''' Called lazily from waveIn_DataAvailable the first time a float sample is metered. Every call
    ''' builds a new aggregator and wires its MaximumCalculated event to updateInputMeters.
    ''' </summary>
    Private Function CreateSampleAggregator() As Boolean
        Try
            inputSampleAggregator = New SampleAggregator With {
                .NotificationCount = 1200 * 4
            }
            AddHandler inputSampleAggregator.MaximumCalculated, AddressOf updateInputMeters
        Catch ex As Exception
            logger.Debug("Player_" & playerid & ex.ToString)
            Return False

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Turns the stored endpoint ID into a position in the list of active capture endpoints.
    ''' CreateWasapiIn indexes that same list. If the ID is not found, _waveinDeviceIndex keeps its
    ''' earlier value.
    ''' </summary>
    Private Sub LoadWasapiDevicesCombo()
        Dim devices = New MMDeviceEnumerator().EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active).ToList()

        For ix = 0 To devices.Count - 1
            If devices(ix).ID = _waveinDeviceID Then
                _waveinDeviceIndex = ix
                Exit For
            End If
        Next
    End Sub


    ''' <summary>
    ''' The ID of each entry is the WaveIn device number that CreateWaveIn expects.
    ''' </summary>
    Public Function GetWaveInDevices()
        Dim lst As New List(Of WaveOutOptions)
        For i = 0 To WaveIn.DeviceCount - 1
            Dim capabilities As WaveInCapabilities = WaveIn.GetCapabilities(i)

            lst.Add(New WaveOutOptions With {.FriendlyName = capabilities.ProductName, .ID = i})
        Next
        Return lst
    End Function
    ''' <summary>
    ''' The return type depends on the output mode: a list of WaveOutOptions for WaveOut, a list of
    ''' MMDevice for WASAPI, and Nothing for any other mode. Callers must check which one they got.
    ''' </summary>
    Public Function GetWaveOutDevices()
        If _waveOutputMode = WaveOutputMode.WaveOut Then
            Dim lst As New List(Of WaveOutOptions)
            For i = 0 To WaveOut.DeviceCount - 1
                Dim capabilities As WaveOutCapabilities = WaveOut.GetCapabilities(i)


                lst.Add(New WaveOutOptions With {.FriendlyName = capabilities.ProductName, .ID = i})
            Next
            Return lst
        ElseIf _waveOutputMode = WaveOutputMode.WASAPI Then
            Dim devices = New MMDeviceEnumerator().EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active).ToList()

            Return devices
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Same lookup as LoadWasapiDevicesCombo, but over render endpoints. An unknown ID leaves
    ''' _waveoutDeviceIndex unchanged.
    ''' </summary>
    Private Sub LoadWaveOutDevices()
        Dim devices = New MMDeviceEnumerator().EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active).ToList()


        For ix = 0 To devices.Count - 1
            If devices(ix).ID = _waveoutDeviceID Then
                _waveoutDeviceIndex = ix
                Exit For
            End If

        Next


    End Sub

    ''' <summary>
    ''' Returns False for -1, meaning no device is selected. The capture format is fixed at 48 kHz
    ''' 16-bit stereo, which is why waveIn_DataAvailable converts WAVEIN input from PCM16 to float.
    ''' The DataAvailable handler is not attached here.
    ''' </summary>
    Private Function CreateWaveIn(device As Integer) As Boolean
        If device = -1 Then
            Return False
        End If
        Try
            _waveIn = New WaveInEvent With {
                .WaveFormat = New WaveFormat(48000, 16, 2),
                .DeviceNumber = device
            }
        Catch
            Return False
        End Try
        logger.Debug("Player_" & playerid & " Create WaveIn")
        Return True
    End Function
    ''' <summary>
    ''' Each setting falls back to a default when its key is missing. A non-numeric multicastport
    ''' makes Integer.Parse throw, and the Catch turns that into a False return.
    ''' </summary>
    Private Function CreateRTPIn() As Boolean
        Try
            ' Parse configuration settings
            Dim bindAddress As String = If(AudioInputSettings.ContainsKey("bindaddress"),
                                      AudioInputSettings("bindaddress"),
                                      GetDefaultBindAddress())
            Dim multicastAddress As String = If(AudioInputSettings.ContainsKey("multicastaddress"),
                                               AudioInputSettings("multicastaddress"),
                                               "239.192.0.32")
            Dim multicastPort As Integer = If(AudioInputSettings.ContainsKey("multicastport"),
                                             Integer.Parse(AudioInputSettings("multicastport")),
                                             5004)
            Dim receiveBufferSize As Integer = 4096

            logger.Info("Player_" & playerid & " Creating RTP Input - Bind: " & bindAddress &
                       ", Multicast: " & multicastAddress & ":" & multicastPort)

            ' Use _globalWaveFormat instead of creating a new configuration
            _waveIn = New RTPAudioReceiver(_globalWaveFormat, bindAddress,
                                          multicastAddress, multicastPort, receiveBufferSize)

            ' Initialize RTP metrics
            RTPBytesReceived = 0
            ' The counters and the window start are reset for each new receiver, so
            ' UpdateRTPMetrics starts its first one-second window from this moment.
            RTPBytesReceivedCounter = 0
            RTPPacketsPerSecond = 0
            RTPPacketCounter = 0
            RTPMetricsTimer = DateTime.UtcNow

        Catch ex As Exception
            logger.Error("Player_" & playerid & " CreateRTPIn Error: " & ex.Message)
            Return False
        End Try

        logger.Debug("Player_" & playerid & " Create RTPIn")
        Return True
    End Function

    ''' <summary>
    ''' Picks the first IPv4 address in the order the host entry lists them. On a machine with
    ''' several network adapters that may not be the adapter carrying the multicast stream, so set
    ''' bindaddress explicitly there. If name resolution fails or no IPv4 address is found, it falls
    ''' back to 0.0.0.0.
    ''' </summary>
    Private Function GetDefaultBindAddress() As String
        Try
            ' Get the first IPv4 address
            Dim host = Dns.GetHostEntry(Dns.GetHostName())
            For Each ip In host.AddressList
                If ip.AddressFamily = AddressFamily.InterNetwork Then
                    Return ip.ToString()
                End If
            Next
        Catch ex As Exception
            logger.Warn("Player_" & playerid & " Could not determine bind address, using 0.0.0.0")
        End Try

        Return "0.0.0.0"
    End Function

    Private Function CreateWasapiIn(device As Integer) As Boolean
        If device = -1 Then
            Return False
        End If
        Try

            Dim enumerator = New MMDeviceEnumerator()
            Dim devicesin = enumerator.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active).ToList()
            Dim devicesout = enumerator.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active).ToList()

            ' device indexes the same active capture list that LoadWasapiDevicesCombo searched. An
            ' index out of range throws, and the Catch turns that into False.
            _waveIn = New WasapiCapture(devicesin(device))

        Catch
            Return False
        End Try
        logger.Debug("Player_" & playerid & " Create WaveIn")
        Return True
    End Function
    ''' <summary>
    ''' Creates the delay buffer that waveIn_DataAvailable fills and GetOutput later drains. If
    ''' creation fails, the error is logged and AsioBuffer is left as it was. The data handler skips
    ''' AddSamples while AsioBuffer is Nothing.
    ''' </summary>
    Private Function CreateBufferedWaveProvider(format As WaveFormat) As Boolean
        Try
            AsioBuffer = New memoryBufferProvider(format, TimeSpan.FromSeconds(6), AudioDelay)

        Catch ex As Exception
            logger.Debug(ex.ToString)
            Return False
        End Try
        logger.Debug("Player_" & playerid & " Create BufferedwaveProvider")
        Return True
    End Function

    Private Function CreateWasapiOut(device As Integer) As Boolean
        ' Unlike the input functions, -1 here selects the first render endpoint instead of
        ' failing.
        If device = -1 Then device = 0

        Try
            ' Dispose old device enumerator first (if it exists)
            DisposeWaveOut()

            ' Create new enumerator and device
            _waveOutDeviceEnum = New MMDeviceEnumerator()
            Dim devicesout = _waveOutDeviceEnum.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active).ToList()

            ' Checked before indexing, so a stale or saved index beyond the current endpoint count
            ' returns False instead of throwing.
            If device >= devicesout.Count Then
                logger?.Warn("Player_" & playerid & " CreateWasapiOut: device index " & device & " out of range (count=" & devicesout.Count & ")")
                Return False
            End If

            _waveOutMMDevice = devicesout(device)
            _waveOut = New WasapiOut(_waveOutMMDevice, AudioClientShareMode.Shared, False, advancedwaveOutLatency)

            ' The monitor buffer is 32-bit float at 48 kHz stereo, so waveIn_DataAvailable takes
            ' its float branch for WASAPI output. With DiscardOnBufferOverflow set, audio that
            ' arrives while the buffer is full is dropped instead of making AddSamples throw.
            _waveOutBuffered = New BufferedWaveProvider(WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)) With {
                .DiscardOnBufferOverflow = True
            }


            ' Init only attaches the buffered provider as the player's source; playback is not
            ' started here.
            TryCast(_waveOut, WasapiOut).Init(_waveOutBuffered)

            ' Keep references alive to prevent premature garbage collection
            GC.KeepAlive(_waveOutMMDevice)
            GC.KeepAlive(_waveOutDeviceEnum)

        Catch ex As Exception
            logger?.Error("Player_" & playerid & " CreateWasapiOut failed for device " & device & ": " & ex.ToString())
            ' Cleanup runs in its own Try, so an error while disposing cannot replace the False
            ' return for the original failure.
            Try
                DisposeWaveOut() ' Cleanup partial resources
            Catch
                ' Ignore cleanup errors
            End Try
            Return False
        End Try


        Return True
    End Function


    ''' <summary>
    ''' Everything shares one Try block, so if SendMail or an earlier status call throws, the later
    ''' notifications are skipped and only the exception is logged. Passing stopped=True drives
    ''' playbackstopped GPI pins to "L".
    ''' </summary>
    Public Sub ErrorPlayBackStopped(sender As Object, e As StoppedEventArgs)

        Try
            logger.Error("Player_" & playerid)

            'relay playback stopped to Axia
            SendMail("Player - " & EncoderUnitName & " PlayBackStopped:", Helpers.BuildNotificationBody("Playback Stopped", EncoderUnitName))
            SendAxiaStatus(StatusPorts, AxiaStatus.Status.playbackstopped, True)
            SendWSStatus(WSStatusPorts, AxiaStatus.Status.playbackstopped, True)
            SendEmberStatus(AxiaStatus.Status.playbackstopped, True)

        Catch ex As Exception
            logger.Error("Player_" & playerid & " " & ex.ToString)

        End Try

    End Sub

    ''' <summary>
    ''' Wraps the provider in a new SampleChannel whose PreVolumeMeter event feeds PostDelayMeter.
    ''' That event fires only while this channel is being read.
    ''' </summary>
    Public Function CreatePostDelayMeter(waveprovider As IWaveProvider) As Boolean

        logger.Debug("Player_" & playerid & " CreatePostDelayMeter")
        Try
            If _postdelaymeter IsNot Nothing Then

                ' Detaching from the old channel stops it from calling PostDelayMeter once it has
                ' been replaced.
                RemoveHandler _postdelaymeter.PreVolumeMeter, AddressOf PostDelayMeter ' release existing event subscription

            End If
            _postdelaymeter = New SampleChannel(waveprovider)
            AddHandler _postdelaymeter.PreVolumeMeter, AddressOf PostDelayMeter

        Catch ex As Exception
            logger.Error("Player_" & playerid & " Create Post Delay Meter Failed " & ex.ToString)
            Return False

        End Try
        Return True
    End Function

    ''' <summary>
    ''' Runs the main buffer handler first, then updates RTP metrics and performs its own packager
    ''' feed and output drain from the unmixed event buffer.
    ''' </summary>
    Private Sub waveInEvent_DataAvailable(sender As Object, e As WaveInEventArgs)
        waveIn_DataAvailable(sender, e)

        ' Update RTP metrics if using RTP input
        If AudioInputMode = AudioInputInterface.WaveInputMode.RTP Then
            UpdateRTPMetrics(e.BytesRecorded)
        End If

        Dim audioOutBytesRecorded As Integer = 0

        ' record audio if CSL not using Processor
        If ProcessorEnabled = False Then

            'reformat stream for recording
            Dim pcm16Length As Integer
            ' For 32-bit float input the PCM16 copy needs half the bytes, so 3840 float bytes
            ' become 1920.
            If _globalWaveFormat.BitsPerSample = 32 Then ' reformat
                pcm16Length = e.BytesRecorded / 2
            Else
                pcm16Length = e.BytesRecorded
            End If

            Dim pcm16Buffer(pcm16Length - 1) As Byte
            If _globalWaveFormat.BitsPerSample = 32 Then
                ' When the stream is not 32-bit, audioOutBytesRecorded stays 0, so the packagers
                ' below receive zero bytes.
                audioOutBytesRecorded = Convertors.FloattoWave16(e.Buffer, pcm16Buffer, 0, e.BytesRecorded)
            End If

            RTMPPackageManagers.ForEach(Sub(m) m.AddSamples(pcm16Buffer, 0, audioOutBytesRecorded))

            IcecastPackageManagers.ForEach(Sub(m) m.AddSamples(pcm16Buffer, 0, audioOutBytesRecorded))

            'feed the HLS packager with samples
            If HLSBuffer IsNot Nothing Then HLSBuffer.AddSamples(pcm16Buffer, 0, audioOutBytesRecorded)

        End If

        AsioTimerUpdate(e.BytesRecorded / 2)


        Dim outBuff(e.BytesRecorded - 1) As Byte


        If GetOutput() IsNot Nothing Then
            GetOutput.Read(outBuff, 0, e.BytesRecorded) ' consume the output buffer to prevent overflows

        End If

    End Sub
    ''' <summary>
    ''' Every callback counts as one packet. RTPBytesReceived is a running total, while
    ''' RTPBytesReceivedCounter and RTPPacketCounter cover only the current window.
    ''' </summary>
    Private Sub UpdateRTPMetrics(bytesReceived As Integer)
        ' Update RTP metrics
        RTPBytesReceivedCounter += bytesReceived
        RTPBytesReceived += bytesReceived
        RTPPacketCounter += 1

        ' Update source address if using RTP
        If _waveIn IsNot Nothing AndAlso TypeOf _waveIn Is RTPAudioReceiver Then
            ' The source is refreshed on every callback, so it follows a change of sender.
            RTPSourceAddress = TryCast(_waveIn, RTPAudioReceiver).SourceAddress
        End If

        ' Calculate packets per second every second
        Dim now = DateTime.UtcNow
        Dim secondsElapsed = now.Subtract(RTPMetricsTimer).TotalSeconds
        ' The rate is computed only when a callback arrives. Example: 100 callbacks over 1.25
        ' seconds give 80. If the stream stops, RTPPacketsPerSecond keeps its last value.
        If secondsElapsed >= 1.0 Then
            RTPPacketsPerSecond = CInt(RTPPacketCounter / secondsElapsed)

            ' Reset counters
            RTPBytesReceivedCounter = 0
            RTPPacketCounter = 0
            RTPMetricsTimer = now

            logger.Debug("Player_" & playerid & " RTP Metrics - Packets/sec: " & RTPPacketsPerSecond & ", Total Bytes: " & RTPBytesReceived)
        End If
    End Sub

    ''' <summary>
    ''' Returns False and logs the first problem found. Input modes not listed in the Select always
    ''' pass.
    ''' </summary>
    Private Function ValidateAudioInputConfiguration() As Boolean
        Select Case AudioInputMode
            Case AudioInputInterface.WaveInputMode.RTP
                If Not AudioInputSettings.ContainsKey("multicastaddress") Then
                    logger.Error("Player_" & playerid & " RTP configuration missing multicast address")
                    Return False
                End If

                If Not AudioInputSettings.ContainsKey("multicastport") Then
                    logger.Error("Player_" & playerid & " RTP configuration missing multicast port")
                    Return False
                End If

                ' Validate IP address
                Dim ip As IPAddress
                If Not IPAddress.TryParse(AudioInputSettings("multicastaddress"), ip) Then
                    logger.Error("Player_" & playerid & " Invalid RTP multicast address")
                    Return False
                End If

                ' Validate multicast address range
                Dim ipBytes = ip.GetAddressBytes()
                ' Only the first octet is checked, 224 to 239. An IPv6 address also parses, but
                ' ff02::1 has a first byte of 255 and is rejected.
                If ipBytes(0) < 224 OrElse ipBytes(0) > 239 Then
                    logger.Error("Player_" & playerid & " RTP multicast address must be in range 224.0.0.0 - 239.255.255.255")
                    Return False
                End If

                ' Validate port
                Dim port As Integer
                ' OrElse stops at a failed parse. A value such as "80" parses but fails the 1024
                ' lower bound.
                If Not Integer.TryParse(AudioInputSettings("multicastport"), port) OrElse port < 1024 OrElse port > 65535 Then
                    logger.Error("Player_" & playerid & " Invalid RTP port (must be 1024-65535)")
                    Return False
                End If

            Case AudioInputInterface.WaveInputMode.ASIO
                If String.IsNullOrEmpty(asioDriverName) Then
                    logger.Error("Player_" & playerid & " ASIO configuration missing driver name")
                    Return False
                End If

                ' Validate ASIO driver is available
                If _asioout IsNot Nothing AndAlso Not _asioout.asioDrivers.Contains(asioDriverName) Then
                    logger.Error("Player_" & playerid & " ASIO driver '" & asioDriverName & "' not found or failed to load")
                    Return False
                End If

                If Not AudioInputSettings.ContainsKey("inputname") Then
                    logger.Error("Player_" & playerid & " ASIO configuration missing input channel")
                    Return False
                End If

            Case AudioInputInterface.WaveInputMode.WAVEIN, AudioInputInterface.WaveInputMode.WASAPI
                If _waveinDeviceIndex < 0 Then
                    logger.Error("Player_" & playerid & " No audio input device selected")
                    Return False
                End If

        End Select

        Return True
    End Function

    ''' <summary>
    ''' The Diag fields count calls, bytes and the time of the last buffer. Nothing here reads them
    ''' back.
    ''' </summary>
    Private Sub waveIn_DataAvailable(sender As Object, e As WaveInEventArgs)
        DiagWaveInCalls += 1
        DiagWaveInBytes += e.BytesRecorded
        DiagWaveInLastUtc = DateTime.UtcNow

        Dim inArgs As WaveInEventArgs = e
        Dim pcmInBackup() As Byte = Nothing
        Dim pcmInBackupBytes As Integer = 0

        ' Create a backup of PCM16 audio before any processing or format conversion
        If AudioInputMode = AudioInputInterface.WaveInputMode.WAVEIN Then
            ' WaveIn input is 16-bit (see CreateWaveIn), so the original PCM16 is kept for the
            ' recorders and does not need to be converted back from float later.
            pcmInBackupBytes = e.BytesRecorded
            ReDim pcmInBackup(pcmInBackupBytes - 1)
            Array.Copy(e.Buffer, pcmInBackup, pcmInBackupBytes)

            ' convert from PCM16 to float for processing
            Dim floatLength As Integer = e.BytesRecorded * 2
            Dim floatBuffer(floatLength - 1) As Byte
            Convertors.Wave16ToFloat(e.Buffer, floatBuffer, e.BytesRecorded)
            inArgs = New WaveInEventArgs(floatBuffer, floatLength)
        End If

        ' Apply channel mix if enabled
        If ChannelMixMode <> ChannelMixMode.None Then
            ' The mix is applied to both the float data and the PCM16 backup, so the delayed path
            ' and the recorders receive the same channel mix.
            ChannelMixer.MixFloat(inArgs.Buffer, inArgs.BytesRecorded, ChannelMixMode)

            If pcmInBackup IsNot Nothing Then
                ChannelMixer.MixPcm16(pcmInBackup, pcmInBackupBytes, ChannelMixMode)
            End If
        End If


        ' The delay buffer receives the mixed data in the stream's own format, before metering and
        ' before the PCM16 conversion.
        If AsioBuffer IsNot Nothing Then AsioBuffer.AddSamples(inArgs.Buffer, 0, inArgs.BytesRecorded)

        'reformat stream for recording
        Dim pcm16Length As Integer
        ' In a 32-bit float stream this is the byte count after conversion to 16-bit, not a sample
        ' count: 3840 float bytes (480 stereo frames) become 1920 PCM16 bytes. It sizes pcm16Buffer;
        ' sampleRateIn counts the bytes recorded, in the stream's own format.
        If _globalWaveFormat.BitsPerSample = 32 Then ' reformat
            pcm16Length = inArgs.BytesRecorded / 2
        Else
            pcm16Length = inArgs.BytesRecorded
        End If
        sampleRateIn.addSamples(inArgs.BytesRecorded, 0)

        Dim recorderOutBytes As Integer = 0
        Dim pcm16Buffer() As Byte
        ' WAVEIN reuses the backup. Other inputs are converted only when they are 32-bit;
        ' otherwise recorderOutBytes stays 0.
        If pcmInBackup IsNot Nothing Then
            pcm16Buffer = pcmInBackup
            recorderOutBytes = pcmInBackupBytes
        Else
            ReDim pcm16Buffer(pcm16Length - 1)
            If _globalWaveFormat.BitsPerSample = 32 Then
                recorderOutBytes = Convertors.FloattoWave16(inArgs.Buffer, pcm16Buffer, 0, inArgs.BytesRecorded)
            End If

        End If

        If predelayencoder IsNot Nothing Then

            ' The pre-delay encoder receives PCM16 taken before the delay buffer, and the original
            ' sender is passed on unchanged.
            predelayencoder.AddSamples(sender, New WaveInEventArgs(pcm16Buffer, recorderOutBytes))

        End If


        ' Monitor input level
        Dim buffer = New WaveBuffer(inArgs.Buffer)
        If _globalWaveFormat.BitsPerSample = 32 Then
            Dim max = 0.0F
            Dim maxR = 0.0F
            ' WaveBuffer reads the bytes as floats, and the loop steps over interleaved stereo
            ' frames. For 3840 bytes the bound is 959, so the pairs run from (0,1) to (958,959),
            ' which is 480 frames.
            For index As Integer = 0 To CInt(inArgs.BytesRecorded / 4 - 1) Step 2

                Dim sampleValueLeft As Single = buffer.FloatBuffer(index)
                Dim sampleValueRight As Single = buffer.FloatBuffer(index + 1)

                If Math.Abs(sampleValueLeft) > max Then max = Math.Abs(sampleValueLeft)
                If Math.Abs(sampleValueRight) > maxR Then maxR = Math.Abs(sampleValueRight)

                If inputSampleAggregator Is Nothing Then CreateSampleAggregator()
                inputSampleAggregator.Add(sampleValueLeft, sampleValueRight)
            Next

        End If

        ' Packager feeding and output draining here happen only for WASAPI and WaveOut output
        ' modes.
        If WaveOutMode = WaveOutputMode.WASAPI OrElse WaveOutMode = WaveOutputMode.WaveOut Then
            If ProcessorEnabled = False Then

                RTMPPackageManagers.ForEach(Sub(m) m.AddSamples(pcm16Buffer, 0, recorderOutBytes))

                IcecastPackageManagers.ForEach(Sub(m) m.AddSamples(pcm16Buffer, 0, recorderOutBytes))

                If HLSBuffer IsNot Nothing Then
                    HLSBuffer.AddSamples(pcm16Buffer, 0, recorderOutBytes)
                    DiagHlsBufferAddCalls += 1
                    DiagHlsBufferBytesAdded += recorderOutBytes
                    DiagHlsBufferLastAddUtc = DateTime.UtcNow
                End If
            End If
            AsioTimerUpdate(inArgs.BytesRecorded / 2)

            Dim outBuff(inArgs.BytesRecorded - 1) As Byte


            If GetOutput() IsNot Nothing Then
                ' Reading as many bytes as were just written keeps the delay buffer level steady.
                ' outBytes can be smaller than requested.
                Dim outBytes As Integer = GetOutput.Read(outBuff, 0, inArgs.BytesRecorded) ' consume the output buffer to prevent overflows
                ' The delayed audio plays on the monitor output: float for WASAPI, PCM16 for WaveOut.
                If _waveOutBuffered IsNot Nothing AndAlso _waveOutBuffered.WaveFormat.BitsPerSample = 16 Then
                    ' Integer division sizes the PCM16 array: 3840 float bytes give 1920. The
                    ' conversion's return value sets how many bytes are queued.
                    Dim pcm(outBytes \ 2 - 1) As Byte
                    _waveOutBuffered.AddSamples(pcm, 0, Convertors.FloattoWave16(outBuff, pcm, 0, outBytes))
                ElseIf _waveOutBuffered IsNot Nothing Then
                    _waveOutBuffered.AddSamples(outBuff, 0, outBytes)
                End If
            End If
        End If

    End Sub

End Class
