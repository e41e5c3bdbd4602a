' Opens, tears down and switches the encoder unit's audio devices for four input modes: RTP,
' WaveIn, WASAPI and ASIO. Each input mode is first mapped to a matching WaveOutMode. Device
' indexes are then resolved from the AudioInputSettings dictionary before the concrete helpers
' create and start the players and capture objects. Output players share the _waveOut field and
' are released through DisposeWaveOut; capture objects share _waveIn, and AddAudioInHandler and
' RemoveAudioInHandler attach and detach their DataAvailable handlers. Reconfigure validates its
' input, then holds UnitMutex while it removes the current input, replaces the settings, keeps the
' existing output pipeline and reopens devices for the new mode.
Imports System.ServiceProcess
Imports System.Threading
Imports CleanStreamPrototypes
Imports Icecast
Imports log4net

Imports MulticastReceiver
Imports Newtonsoft.Json
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports NAudio.Wave.SampleProviders
Imports System.Net
Imports RTPAudio
Imports WebSocketSharp
Imports System.Runtime.InteropServices
Imports ccSTimer
Imports HLS
Imports System.Net.Security
Imports MailKit
Imports MailKit.Net.Smtp
Imports System.Web.UI.WebControls
Imports System.Web.UI
Imports MimeKit

Partial Public Class EncoderUnit
    Implements IAudioDevice








    ''' <summary>
    ''' Picks the channel lists for asioDriverName from _asioout. If that driver is missing it falls
    ''' back to the first list the collection yields, and if there are none it uses an empty list.
    ''' Whenever _asioout exists, asioinputs and asiooutputs are non-null afterwards. WaveOutMode
    ''' ends as ASIO in both branches. When _asioout is Nothing, the two lists keep whatever values
    ''' they had before.
    ''' </summary>
    Public Sub LoadASIODeviceChannels()
        If _asioout IsNot Nothing Then
            ' Get input channels for the current driver
            If _asioout.inputs.ContainsKey(asioDriverName) Then
                asioinputs = _asioout.inputs(asioDriverName)
            ElseIf _asioout.inputs.Count > 0 Then
                ' Fallback when the configured driver name is not a key: with two drivers
                ' registered and neither matching, the input list of whichever driver enumerates
                ' first is used.
                asioinputs = _asioout.inputs.Values(0)
            Else
                ' An empty list rather than Nothing, so callers can iterate it. It also stops
                ' OpenAudioDevices, which reloads only when asioinputs Is Nothing, from trying
                ' again.
                asioinputs = New List(Of WaveOutOptions)
            End If

            ' Get output channels for the current driver
            If _asioout.outputs.ContainsKey(asioDriverName) Then
                asiooutputs = _asioout.outputs(asioDriverName)
            ElseIf _asioout.outputs.Count > 0 Then
                asiooutputs = _asioout.outputs.Values(0)
            Else
                asiooutputs = New List(Of WaveOutOptions)
            End If

            WaveOutMode = WaveOutputMode.ASIO
        Else
            WaveOutMode = WaveOutputMode.ASIO
        End If
    End Sub

    ''' <summary>
    ''' Sets WaveOutMode from AudioInputMode before OpenAudioDevicesBase runs, so the mode already
    ''' matches the input when the shared pipeline is built. It then does the mode-specific device
    ''' work. RTP, WAVEIN and WASAPI return the result of opening their input. ASIO, or any unlisted
    ''' mode, falls through to True. Any exception anywhere in the sequence is swallowed and turned
    ''' into False.
    ''' </summary>
    Public Function OpenAudioDevices() As Boolean
        Try
            ' Handle mode-specific initialization
            Select Case AudioInputMode

                Case AudioInputInterface.WaveInputMode.RTP
                    WaveOutMode = WaveOutputMode.RTP
                Case AudioInputInterface.WaveInputMode.WAVEIN
                    WaveOutMode = WaveOutputMode.WAVEOUT
                Case AudioInputInterface.WaveInputMode.WASAPI
                    WaveOutMode = WaveOutputMode.WASAPI
                Case AudioInputInterface.WaveInputMode.ASIO
                    WaveOutMode = WaveOutputMode.ASIO
            End Select


            ' Open all other devices
            OpenAudioDevicesBase()


            ' A second dispatch on the same mode, done after the base pipeline exists, because the
            ' device helpers below feed into it.
            Select Case AudioInputMode
                Case AudioInputInterface.WaveInputMode.ASIO
                    ' Load ASIO channels if not already loaded
                    If asioinputs Is Nothing Then
                        ' Loads only on the first open. A list set earlier, even an empty one, is
                        ' reused as is.
                        LoadASIODeviceChannels()
                    End If
                    ' Update the AudioInput with the channel list
                    Dim asioInput As AudioInputASIO = TryCast(AudioInput, AudioInputASIO)
                    If asioInput IsNot Nothing AndAlso asioinputs IsNot Nothing Then
                        asioInput.AsioChannels = asioinputs
                    End If
                Case AudioInputInterface.WaveInputMode.RTP
                    ' The RTP open result becomes this method's result directly.
                    Return OpenAudioDevicesRTP()
                Case AudioInputInterface.WaveInputMode.WAVEIN
                    ' Use AudioInputSettings for device/channel selection
                    If AudioInputSettings.ContainsKey("outputdevice") Then
                        ' Without an "outputdevice" key, _waveoutDeviceIndex keeps its previous
                        ' value.
                        _waveoutDeviceIndex = GetWaveOutDeviceIndex(AudioInputSettings("outputdevice"))
                    End If
                    ' "inputdevice" takes priority over "inputname". When both keys exist, only
                    ' the inputdevice value is looked up.
                    If AudioInputSettings.ContainsKey("inputdevice") Then
                        _waveinDeviceIndex = GetWaveInDeviceIndex(AudioInputSettings("inputdevice"))
                    ElseIf AudioInputSettings.ContainsKey("inputname") Then
                        _waveinDeviceIndex = GetWaveInDeviceIndex(AudioInputSettings("inputname"))
                    End If
                    ' The output is opened first and its result is ignored, so the Boolean
                    ' returned reflects only the capture side.
                    OpenWaveOutAudioDevices()
                    Return OpenWaveInAudioDevices()

                Case AudioInputInterface.WaveInputMode.WASAPI
                    ' Prefer deviceid (PnP endpoint ID) for stability; fall back to name matching.
                    Dim wasapiOutDeviceId As String = If(AudioInputSettings.ContainsKey("outputdeviceid"), AudioInputSettings("outputdeviceid"), "")
                    Dim wasapiOutName As String = If(AudioInputSettings.ContainsKey("outputdevice"), AudioInputSettings("outputdevice"), "")
                    If Not String.IsNullOrEmpty(wasapiOutDeviceId) OrElse Not String.IsNullOrEmpty(wasapiOutName) Then
                        _waveoutDeviceIndex = GetWasapiOutDeviceIndexById(wasapiOutDeviceId, wasapiOutName)
                    End If
                    Dim wasapiInDeviceId As String = If(AudioInputSettings.ContainsKey("inputdeviceid"), AudioInputSettings("inputdeviceid"), "")
                    ' The name falls back in order: "inputdevice", then "inputname", then empty.
                    Dim wasapiInName As String = If(AudioInputSettings.ContainsKey("inputdevice"), AudioInputSettings("inputdevice"), If(AudioInputSettings.ContainsKey("inputname"), AudioInputSettings("inputname"), ""))
                    If Not String.IsNullOrEmpty(wasapiInDeviceId) OrElse Not String.IsNullOrEmpty(wasapiInName) Then
                        _waveinDeviceIndex = GetWasapiInDeviceIndexById(wasapiInDeviceId, wasapiInName)
                    End If
                    ' As in the WaveIn case, a failed WASAPI output does not change the returned
                    ' value; only the capture open decides it.
                    OpenWasapiOutAudioDevices()
                    Return OpenWasapiInAudioDevices()
            End Select


        Catch ex As Exception
            Return False
        End Try
        ' Reached for ASIO and for any mode without a case above.
        Return True
    End Function

    ' Creates the WaveOut device
    Private Function CreateWaveOut(device As Integer) As Boolean
        ' -1 is the "no device" index. Creation is refused before the device count is even
        ' queried.
        If device = -1 Then
            logger?.Warn("Player_" & playerid & " CreateWaveOut skipped: device index is -1")
            Return False
        End If

        ' Defensive: WaveOut.DeviceCount can empty/throw if the output audio service
        ' is restarting. When the device is no longer present, skip init rather than
        ' letting WaveOutEvent.Init throw and cascade into a service fault.
        Dim deviceCount As Integer = 0
        Try
            ' The count is read fresh on every call, so a device removed since the index was
            ' resolved is caught below.
            deviceCount = WaveOut.DeviceCount
        Catch ex As Exception
            logger?.Error("Player_" & playerid & " CreateWaveOut: WaveOut.DeviceCount threw: " & ex.Message)
            Return False
        End Try
        ' Valid indexes run from 0 to count-1. For example, a count of 2 with device 2 is
        ' rejected, and a count of 0 rejects every index.
        If device >= deviceCount Then
            logger?.Warn("Player_" & playerid & " CreateWaveOut: device index " & device & " out of range (count=" & deviceCount & ")")
            Return False
        End If

        Try
            ' If something already created a waveout instance, shut it down first.
            ' Never leave a stale handle — even a stopped-but-undisposed WaveOutEvent
            ' keeps a winmm handle open and will trip "already initialised".
            DisposeWaveOut()

            _waveOut = New WaveOutEvent() With {
                    .DeviceNumber = device
                }
            ' Buffered wave provider and discard old data if required
            ' 48khz 16bit 2 channel
            _waveOutBuffered = New BufferedWaveProvider(New WaveFormat(48000, 16, 2)) With {
                .DiscardOnBufferOverflow = True
            }

            ' The cast always succeeds here because _waveOut was just assigned a WaveOutEvent.
            ' Latency and buffer count come from the advanced settings fields.
            Dim player = TryCast(_waveOut, WaveOutEvent)
            player.DesiredLatency = advancedwaveOutLatency
            player.NumberOfBuffers = advancedwaveOutBuffers

            ' The handler is attached to each new instance. DisposeWaveOut removes it again so
            ' that a disposed player no longer calls ErrorPlayBackStopped.
            AddHandler player.PlaybackStopped, AddressOf ErrorPlayBackStopped

            Try
                player.Init(_waveOutBuffered)
            Catch eInit As NAudio.MmException
                ' Device "already initialised" can fire if a prior disposal was
                ' incomplete. One retry after a short settle covers that race.
                logger?.Warn("Player_" & playerid & " CreateWaveOut: Init failed (" & eInit.Message & "), disposing and retrying once")
                ' Disposal errors are ignored here, because a clean new instance is built right
                ' after the 150 ms pause anyway.
                Try : player.Dispose() : Catch : End Try
                _waveOut = Nothing
                System.Threading.Thread.Sleep(150)

                ' The retry rebuilds the player with the same device and reuses the same buffer. A
                ' second Init failure is not caught locally; it reaches the outer Catch, which
                ' disposes the player and returns False. Exceptions other than MmException skip
                ' the retry entirely.
                _waveOut = New WaveOutEvent() With {
                    .DeviceNumber = device
                }
                player = TryCast(_waveOut, WaveOutEvent)
                player.DesiredLatency = advancedwaveOutLatency
                player.NumberOfBuffers = advancedwaveOutBuffers
                AddHandler player.PlaybackStopped, AddressOf ErrorPlayBackStopped
                player.Init(_waveOutBuffered)
            End Try
        Catch ex As Exception
            logger?.Error("Player_" & playerid & " CreateWaveOut failed for device " & device & ": " & ex.ToString)
            ' Ensures that no half-initialised player is left in _waveOut after a failure.
            Try : DisposeWaveOut() : Catch : End Try
            Return False
        End Try
        Return True
    End Function

    ' Safely tears down whichever IWavePlayer flavor is in _waveOut.
    Private Sub DisposeWaveOut()
        Try
            If _waveOut Is Nothing Then Return

            Dim ev As WaveOutEvent = TryCast(_waveOut, WaveOutEvent)
            If ev IsNot Nothing Then
                ' A failed Stop is ignored so that Dispose still runs.
                Try : ev.Stop() : Catch : End Try
                RemoveHandler ev.PlaybackStopped, AddressOf ErrorPlayBackStopped
                ev.Dispose()
            Else
                Dim wo As WasapiOut = TryCast(_waveOut, WasapiOut)
                If wo IsNot Nothing Then
                    Try : wo.Stop() : Catch : End Try
                    wo.Dispose()
                Else
                    Dim disp As IDisposable = TryCast(_waveOut, IDisposable)
                    If disp IsNot Nothing Then disp.Dispose()
                End If
            End If
        Catch ex As Exception
            logger?.Debug("Player_" & playerid & " DisposeWaveOut error: " & ex.Message)
        Finally
            ' Cleared in Finally so a failed Dispose still leaves no stale reference for the next
            ' CreateWaveOut.
            _waveOut = Nothing
            Try
                If Not _waveOutMMDevice Is Nothing Then _waveOutMMDevice.Dispose()
            Catch : End Try
            _waveOutMMDevice = Nothing

            Try
                If Not _waveOutDeviceEnum Is Nothing Then _waveOutDeviceEnum.Dispose()
            Catch : End Try
            _waveOutDeviceEnum = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' On creation failure, playbackstopped is reported through SendAxiaStatus, SendWSStatus and
    ''' SendEmberStatus before returning False.
    ''' </summary>
    Public Function OpenWaveOutAudioDevices() As Boolean

        ' Only a creation failure sends the playbackstopped status reports. A type mismatch or a
        ' Play failure below returns False without reporting.
        If CreateWaveOut(_waveoutDeviceIndex) = False Then
            Me.SendAxiaStatus(StatusPorts, AxiaStatus.Status.playbackstopped, False)
            Me.SendWSStatus(WSStatusPorts, AxiaStatus.Status.playbackstopped, False)
            SendEmberStatus(AxiaStatus.Status.playbackstopped, False)
            Return False
        End If

        ' Guards the cast before Play. CreateWaveOut is expected to leave a WaveOutEvent here on
        ' success.
        Dim ev As WaveOutEvent = TryCast(_waveOut, WaveOutEvent)
        If ev Is Nothing Then
            logger?.Error("Player_" & playerid & " OpenWaveOutAudioDevices: _waveOut is not a WaveOutEvent after CreateWaveOut (got " & If(_waveOut Is Nothing, "Nothing", _waveOut.GetType().Name) & ")")
            Return False
        End If

        Try
            ev.Play()
        Catch ex As Exception
            logger?.Error("Player_" & playerid & " OpenWaveOutAudioDevices: Play() threw: " & ex.ToString)
            ' After a Play failure, disposing leaves _waveOut as Nothing instead of an initialised
            ' but silent player.
            Try : DisposeWaveOut() : Catch : End Try
            Return False
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Disposes any existing WaveInEvent or WasapiCapture, then builds a new capture for
    ''' _waveinDeviceIndex. It starts recording and returns True only when the result is a
    ''' WaveInEvent. The type checks compare exact types with GetType, so subclasses do not match.
    ''' No DataAvailable handler is attached here; Reconfigure calls AddAudioInHandler afterwards.
    ''' </summary>
    Public Function OpenWaveInAudioDevices() As Boolean
        ' handle wavein teardown
        If Not _waveIn Is Nothing Then
            If _waveIn.GetType Is GetType(WaveInEvent) Then
                Dim wi As WaveInEvent = TryCast(_waveIn, WaveInEvent)
                wi.StopRecording()
                ' There is a 50 ms pause between stopping the recording and detaching the handler.
                Thread.Sleep(50)
                RemoveHandler wi.DataAvailable, AddressOf waveIn_DataAvailable
                wi.Dispose()
            ElseIf _waveIn.GetType Is GetType(WasapiCapture) Then
                Dim wc As WasapiCapture = TryCast(_waveIn, WasapiCapture)
                wc.StopRecording()
                Thread.Sleep(50)
                RemoveHandler wc.DataAvailable, AddressOf waveIn_DataAvailable
                wc.Dispose()
            End If
            ' The reference is cleared whether or not one of the two type branches matched.
            _waveIn = Nothing
        End If
        ' handle wavein
        If CreateWaveIn(_waveinDeviceIndex) = True Then
            If Not _waveIn Is Nothing Then
                If _waveIn.GetType Is GetType(WaveInEvent) Then
                    ' WaveIn used for and audio inputs and RTP receive
                    TryCast(_waveIn, WaveInEvent).StartRecording()
                    Return True
                End If
            End If
        End If
        ' False covers three cases: creation failed, _waveIn stayed Nothing, or the object created
        ' was not a WaveInEvent.
        Return False
    End Function

    ''' <summary>
    ''' The WASAPI counterpart of OpenWaveOutAudioDevices. Only a creation failure sends the status
    ''' reports; a type mismatch or a Play failure just logs and returns False.
    ''' </summary>
    Public Function OpenWasapiOutAudioDevices() As Boolean
        If CreateWasapiOut(_waveoutDeviceIndex) = False Then
            Me.SendAxiaStatus(StatusPorts, AxiaStatus.Status.playbackstopped, False)
            Me.SendWSStatus(WSStatusPorts, AxiaStatus.Status.playbackstopped, False)
            SendEmberStatus(AxiaStatus.Status.playbackstopped, False)
            Return False
        End If

        Dim wasapi As WasapiOut = TryCast(_waveOut, WasapiOut)
        If wasapi Is Nothing Then
            logger?.Error("Player_" & playerid & " OpenWasapiOutAudioDevices: _waveOut is not a WasapiOut after CreateWasapiOut (got " & If(_waveOut Is Nothing, "Nothing", _waveOut.GetType().Name) & ")")
            Return False
        End If

        Try
            wasapi.Play()
        Catch ex As Exception
            logger?.Error("Player_" & playerid & " OpenWasapiOutAudioDevices: Play() threw: " & ex.ToString)
            Try : DisposeWaveOut() : Catch : End Try
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Disposes an existing WasapiCapture, detaching its handler first, and does not call
    ''' StopRecording here. It then creates a new capture for _waveinDeviceIndex and starts it. It
    ''' returns True only when the new _waveIn is exactly a WasapiCapture.
    ''' </summary>
    Public Function OpenWasapiInAudioDevices() As Boolean
        ' handle wasapi input teardown
        If Not _waveIn Is Nothing Then
            If _waveIn.GetType Is GetType(WasapiCapture) Then
                RemoveHandler TryCast(_waveIn, WasapiCapture).DataAvailable, AddressOf waveIn_DataAvailable
                TryCast(_waveIn, WasapiCapture).Dispose()
            End If
        End If
        ' handle wasapi input using raw NAudio WasapiCapture
        If CreateWasapiIn(_waveinDeviceIndex) = True Then
            If Not _waveIn Is Nothing Then
                If _waveIn.GetType Is GetType(WasapiCapture) Then
                    TryCast(_waveIn, WasapiCapture).StartRecording()
                    Return True
                End If
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Attaches the DataAvailable handler that matches WaveOutMode. WAVEOUT and WASAPI route to
    ''' waveIn_DataAvailable, and RTP routes to waveInEvent_DataAvailable. If _waveIn has a
    ''' different type than the mode expects, nothing is attached. Each call adds a further
    ''' subscription, so it must pair with RemoveAudioInHandler to avoid delivering buffers twice.
    ''' </summary>
    Public Sub AddAudioInHandler()
        If _waveIn Is Nothing Then
            logger?.Warn("Player_" & playerid & " AddAudioInHandler: _waveIn is Nothing for WaveOutMode=" & WaveOutMode.ToString() & "; skipping handler attach")
            Return
        End If
        Select Case Me.WaveOutMode
            Case WaveOutputMode.WAVEOUT
                Dim wi As WaveInEvent = TryCast(_waveIn, WaveInEvent)
                If wi IsNot Nothing Then
                    AddHandler wi.DataAvailable, AddressOf waveIn_DataAvailable
                End If
            Case WaveOutputMode.WASAPI
                Dim wc As WasapiCapture = TryCast(_waveIn, WasapiCapture)
                If wc IsNot Nothing Then
                    AddHandler wc.DataAvailable, AddressOf waveIn_DataAvailable
                End If
            Case WaveOutputMode.RTP
                Dim rx As RTPAudioReceiver = TryCast(_waveIn, RTPAudioReceiver)
                If rx IsNot Nothing Then
                    AddHandler rx.DataAvailable, AddressOf waveInEvent_DataAvailable
                End If
            ' Nothing is attached for ASIO in this method.
            Case WaveOutputMode.ASIO
        End Select

    End Sub

    ''' <summary>
    ''' Detaches the handler for whichever capture type is present, stops recording, then disposes
    ''' _waveIn and clears it. The checks use TypeOf, so subclasses also match. If anything throws,
    ''' the error is logged and _waveIn may remain set.
    ''' </summary>
    Public Sub RemoveAudioInHandler()
        Try
            If _waveIn Is Nothing Then Return
            If TypeOf _waveIn Is WaveInEvent Then
                RemoveHandler TryCast(_waveIn, WaveInEvent).DataAvailable, AddressOf waveIn_DataAvailable
                TryCast(_waveIn, WaveInEvent).StopRecording()
            ElseIf TypeOf _waveIn Is WasapiCapture Then
                RemoveHandler TryCast(_waveIn, WasapiCapture).DataAvailable, AddressOf waveIn_DataAvailable
                TryCast(_waveIn, WasapiCapture).StopRecording()
            ElseIf TypeOf _waveIn Is RTPAudio.RTPAudioReceiver Then
                RemoveHandler TryCast(_waveIn, RTPAudio.RTPAudioReceiver).DataAvailable, AddressOf waveInEvent_DataAvailable
                TryCast(_waveIn, RTPAudio.RTPAudioReceiver).StopRecording()
            End If
            ' Dispose runs for any capture type, even when none of the branches above matched.
            _waveIn.Dispose()
            _waveIn = Nothing
        Catch ex As Exception
            logger.Error("Player_" & playerid & " RemoveAudioInHandler Error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' Rebuilds the pipeline only if at least one of the four objects is missing. In that case the
    ''' whole OpenAudioDevicesBase runs again. When all four exist this does nothing, so existing
    ''' provider references stay stable.
    ''' </summary>
    Private Sub EnsurePipelineBuilt()
        ' Guard against calls that arrive before OpenAudioDevicesBase has ever
        ' built the output pipeline (_postdelaymeter, HLSBuffer, AsioBuffer,
        ' PostStreamingProvider).
        If HLSBuffer Is Nothing OrElse AsioBuffer Is Nothing OrElse PostStreamingProvider Is Nothing OrElse _postdelaymeter Is Nothing Then
            logger.Info("Player_" & playerid & " Reconfigure: pipeline missing, rebuilding via OpenAudioDevicesBase")
            OpenAudioDevicesBase()
        End If
    End Sub

    Public Function GetAudioConfig() As AudioInputConfig
        ' Builds a config snapshot from the current mode and settings dictionary.
        Return AudioInputConfig.FromDictionary(AudioInputMode, AudioInputSettings)
    End Function

    Public Function Reconfigure(config As AudioInputConfig, Optional newName As String = Nothing) As String
        ' A null config is rejected with a message before any state is touched.
        If config Is Nothing Then Return "config is required"
        Return Reconfigure(config.Mode, config.ToDictionary(), newName)
    End Function

    ''' <summary>
    ''' Returns an empty string on success, or an error message on failure. Validation failures and
    ''' exceptions are both reported this way rather than thrown.
    ''' </summary>
    Public Function Reconfigure(newMode As AudioInputInterface.WaveInputMode, newSettings As Dictionary(Of String, String), Optional newName As String = Nothing) As String
        ' Fail fast before any teardown so a bad payload can't wipe out a
        ' working source on an unknown/empty mode or an incomplete config.
        Dim validationError As String = ValidateReconfigure(newMode, newSettings)
        If Not String.IsNullOrEmpty(validationError) Then
            logger.Error("Player_" & playerid & " Reconfigure validation failed: " & validationError)
            Return validationError
        End If

        ' Hold the player's mutex so the tear-down window isn't observed
        ' mid-transition by another caller.
        UnitMutex.WaitOne()
        Try
            ' Tear down only the input device handlers. The audio pipeline
            ' (AsioBuffer, _postdelaymeter, PostStreamingProvider, HLSBuffer) is
            ' intentionally preserved so that downstream consumers keep their
            ' references intact.
            RemoveAudioInHandler()

            ' Update config with new values
            AudioInputMode = newMode

            ' Derive WaveOutMode from newMode so the dispatch matches the
            ' user-selected input instead of keeping the prior mode.
            Select Case newMode
                Case AudioInputInterface.WaveInputMode.RTP
                    WaveOutMode = WaveOutputMode.RTP
                Case AudioInputInterface.WaveInputMode.WAVEIN
                    WaveOutMode = WaveOutputMode.WAVEOUT
                Case AudioInputInterface.WaveInputMode.WASAPI
                    WaveOutMode = WaveOutputMode.WASAPI
                Case AudioInputInterface.WaveInputMode.ASIO
                    WaveOutMode = WaveOutputMode.ASIO
            End Select
            ' The settings are replaced wholesale, not merged. Keys missing from newSettings are
            ' gone afterwards, and a Nothing newSettings leaves the dictionary empty.
            AudioInputSettings.Clear()
            If newSettings IsNot Nothing Then
                For Each kvp In newSettings
                    AudioInputSettings.Add(kvp.Key, kvp.Value)
                Next
            End If
            If AudioInputSettings.ContainsKey("channelmixmode") AndAlso Not String.IsNullOrEmpty(AudioInputSettings("channelmixmode")) Then
                ' The current ChannelMixMode is passed as the fallback, so the current mode is
                ' kept when the text does not parse.
                ChannelMixMode = AudioInputConfig.ParseChannelMixMode(AudioInputSettings("channelmixmode"), ChannelMixMode)
            End If
            ' Writes the normalised mode back, so the "channelmixmode" key always exists after
            ' this. For example, settings without that key end up holding the current
            ' ChannelMixMode.ToString().
            AudioInputSettings("channelmixmode") = ChannelMixMode.ToString()
            If Not String.IsNullOrEmpty(newName) Then
                ' Keep the unit name in sync with the caller-supplied name.
                EncoderUnitName = newName
            End If

            ' Rebuild the OpenAudioDevicesBase outputs if they were never built.
            ' In the normal mode-switch case this is a no-op and every output
            ' keeps its stable provider reference.
            EnsurePipelineBuilt()

            ' Reset meters to -80dB (no signal) before switching the source.
            ' The meter handlers overwrite these as soon as the new source produces audio.
            inLeftDB = -80
            inRightDB = -80
            outLeftDB = -80
            outRightDB = -80

            'clear rtp properties
            If newMode = AudioInputInterface.WaveInputMode.RTP Then
                RTPBytesReceived = 0
                RTPPacketsPerSecond = 0
                RTPSourceAddress = ""
            End If

            ' Set up audio input based on mode.
            ' Call the concrete OpenWaveOut/OpenWaveIn/OpenWasapiOut/OpenWasapiIn helpers rather than
            ' OpenAudioDevices(), which re-dispatches on AudioInputMode and rebuilds the pipeline.
            Select Case newMode
                Case AudioInputInterface.WaveInputMode.ASIO
                    If newSettings IsNot Nothing AndAlso newSettings.ContainsKey("drivername") Then
                        ' Without a "drivername" key, the previous asioDriverName is kept.
                        asioDriverName = newSettings("drivername")
                    End If
                    ' Unlike OpenAudioDevices, this reloads the channel lists every time, so a new
                    ' driver name takes effect.
                    LoadASIODeviceChannels()
                    WaveOutMode = WaveOutputMode.ASIO
                    ' Resolve the input channel from an explicit index if given;
                    ' otherwise the friendlyname is used to find the right channel.
                    Dim asioInputName As String = If(newSettings IsNot Nothing AndAlso newSettings.ContainsKey("inputname"), newSettings("inputname"), "")
                    ' "friendlyname" defaults to the inputname value when absent.
                    Dim asioFriendlyName As String = If(newSettings IsNot Nothing AndAlso newSettings.ContainsKey("friendlyname"), newSettings("friendlyname"), asioInputName)
                    Dim asioInputChannelIndex As Integer = -1
                    If newSettings IsNot Nothing AndAlso newSettings.ContainsKey("inputchannel") Then
                        ' Integer.TryParse writes 0 on failure. A present but non-numeric
                        ' "inputchannel" therefore becomes channel 0, passes the >= 0 check and is
                        ' applied as an explicit index. Without the key, the value stays at -1.
                        Integer.TryParse(newSettings("inputchannel"), asioInputChannelIndex)
                    End If
                    Dim newAsioInputObj As New AudioInputASIO()
                    newAsioInputObj.Configure(asioinputs, asioInputName, asioFriendlyName, asioInputChannelIndex)
                    ' AudioInput is replaced with the newly configured ASIO input object. This
                    ' branch opens no device and attaches no handler.
                    AudioInput = newAsioInputObj
                    If asioInputChannelIndex >= 0 Then
                        ' An explicit channel index is the final answer for _waveinDeviceIndex.
                        _waveinDeviceIndex = asioInputChannelIndex
                        logger?.Info("Player_" & playerid & " Reconfigure ASIO: input channel " & asioInputChannelIndex & " (""" & asioInputName & """)")
                    End If
                    Dim asioOutputChannelIndex As Integer
                    ' Because of short-circuit evaluation, an unparsable or negative
                    ' "outputchannel" leaves both the output offset and the index unchanged. For
                    ' example, "3" sets both asiooutputoffset and _waveoutDeviceIndex to 3.
                    If newSettings IsNot Nothing AndAlso newSettings.ContainsKey("outputchannel") AndAlso Integer.TryParse(newSettings("outputchannel"), asioOutputChannelIndex) AndAlso asioOutputChannelIndex >= 0 Then
                        asiooutputoffset = asioOutputChannelIndex
                        _waveoutDeviceIndex = asioOutputChannelIndex
                    End If
                Case AudioInputInterface.WaveInputMode.RTP
                    ' The result of the RTP open is not checked; the handler is attached to
                    ' whatever _waveIn holds afterwards.
                    OpenAudioDevicesRTP()
                    AddAudioInHandler()
                Case AudioInputInterface.WaveInputMode.WAVEIN
                    If AudioInputSettings.ContainsKey("outputdevice") Then
                        _waveoutDeviceIndex = GetWaveOutDeviceIndex(AudioInputSettings("outputdevice"))
                    End If
                    If AudioInputSettings.ContainsKey("inputdevice") Then
                        _waveinDeviceIndex = GetWaveInDeviceIndex(AudioInputSettings("inputdevice"))
                    ElseIf AudioInputSettings.ContainsKey("inputname") Then
                        _waveinDeviceIndex = GetWaveInDeviceIndex(AudioInputSettings("inputname"))
                    End If
                    ' Results of both opens are ignored, so Reconfigure still returns success if
                    ' the devices fail to open.
                    OpenWaveOutAudioDevices()
                    OpenWaveInAudioDevices()
                    ' Re-wire DataAvailable so the pump receives samples from the newly-created WaveInEvent.
                    AddAudioInHandler()
                Case AudioInputInterface.WaveInputMode.WASAPI
                    Dim wasapiOutDeviceId As String = If(AudioInputSettings.ContainsKey("outputdeviceid"), AudioInputSettings("outputdeviceid"), "")
                    Dim wasapiOutName As String = If(AudioInputSettings.ContainsKey("outputdevice"), AudioInputSettings("outputdevice"), "")
                    If Not String.IsNullOrEmpty(wasapiOutDeviceId) OrElse Not String.IsNullOrEmpty(wasapiOutName) Then
                        _waveoutDeviceIndex = GetWasapiOutDeviceIndexById(wasapiOutDeviceId, wasapiOutName)
                    End If
                    Dim wasapiInDeviceId As String = If(AudioInputSettings.ContainsKey("inputdeviceid"), AudioInputSettings("inputdeviceid"), "")
                    Dim wasapiInName As String = If(AudioInputSettings.ContainsKey("inputdevice"), AudioInputSettings("inputdevice"), If(AudioInputSettings.ContainsKey("inputname"), AudioInputSettings("inputname"), ""))
                    If Not String.IsNullOrEmpty(wasapiInDeviceId) OrElse Not String.IsNullOrEmpty(wasapiInName) Then
                        _waveinDeviceIndex = GetWasapiInDeviceIndexById(wasapiInDeviceId, wasapiInName)
                    End If
                    OpenWasapiOutAudioDevices()
                    OpenWasapiInAudioDevices()
                    ' Same re-wire for WASAPI so DataAvailable fires on the new WasapiCapture.
                    AddAudioInHandler()
            End Select

            ' The empty string tells callers the reconfigure succeeded.
            Return ""
        Catch ex As Exception
            logger.Error("Player_" & playerid & " Reconfigure error: " & ex.ToString())
            ' When an exception ends the method here, the mode and settings have already been
            ' replaced, so the unit can be left partly switched to the new configuration.
            Return ex.Message
        Finally
            Try
                UnitMutex.ReleaseMutex()
            Catch
            End Try
        End Try
    End Function

End Class
