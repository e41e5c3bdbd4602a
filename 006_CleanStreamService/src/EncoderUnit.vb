' Holds the settings and live state of one encoder unit: its input and output audio devices, the
' audio processor and its presets, the delay buffer, the HLS, RTMP and Icecast packagers, the
' control and status ports, and diagnostic counters. Many setters do more than store a value. The
' device setters turn a name into an index according to WaveOutMode, so WaveOutMode must be set
' before WaveInDevice or WaveOutDevice. ProcessorEnabled tears down the audio devices and reopens
' them. ProcessorBypassed broadcasts a JSON status message. Option Compare Text makes string = and
' <> ignore case, so device-name lookups and the empty-preset check are case-insensitive.
Option Compare Text

Imports System.Collections.Generic
Imports System.Collections.Concurrent
Imports System.Threading
Imports NAudio
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports System.Web.HttpUtility
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Partial Public Class EncoderUnit
    Implements CleanStreamPrototypes.IAudioDevice


    ''' <summary>
    ''' Fields marked JsonIgnore are left out when Newtonsoft.Json serializes the unit; the other
    ''' public fields and properties are written out.
    ''' </summary>
    <JsonIgnore()>
    Public LameList As List(Of PlayerLameClass)
    Public EmailServerSettings As EmailSettings
    Private _emailgroup As String

    <JsonIgnore()>
    Public EPLicence As Licence

    Private commandtimerList As New List(Of DelayedCommandTimer)
    Public mailSend As Thread
    Public smtpClient As MailKit.Net.Smtp.SmtpClient

    <JsonIgnore()>
    Public logger As log4net.ILog
    Public predelayencoder As webencoder
    Public postdelayencoder As webencoder
    Dim sampleChannel As NAudio.Wave.SampleProviders.SampleChannel
    Public AsioBuffer As memoryBufferProvider
    Private _postdelaymeter, _predelaymeter As NAudio.Wave.SampleProviders.SampleChannel
    Dim inputSampleAggregator As SampleAggregator
    Public EncoderUnitGuid As Guid
    Public EncoderUnitName As String
    Public playerid As Integer
    Public DelayedManifestLicensed As Boolean
    Dim _presetselected As String
    Public MinDb As Double
    Public MaxDb As Double
    Private _internalDelayOffsetMS As Integer
    Private _waveinDeviceID As String
    Public _waveinDeviceIndex As Integer
    Private _waveoutDeviceID As String

    Public _waveoutDeviceIndex As Integer
    Public _waveoutDeviceString As String
    Public _waveinDeviceString As String
    Private _waveIn As Object
    'MMDevice exception for asio may be turn off asio and restart asio
    Private _waveOut As Object
    Private _waveOutBuffered As BufferedWaveProvider
    Public _waveOutputMode As WaveOutputMode

    Public advancedwaveOutLatency As Integer
    Public advancedwaveOutBuffers As Integer

    Private _waveOutMMDevice As MMDevice
    Private _waveOutDeviceEnum As MMDeviceEnumerator
    ''' <summary>
    ''' Shared format of 48 kHz, two-channel 32-bit IEEE float; GetProcessorLatency also asks for
    ''' latency at 48000.
    ''' </summary>
    Private _globalWaveFormat As WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)
    Public Event ClearAsioOutput As ClearAsioOutputEventHandler
    Public asiooutputoffset As Integer
    Public asiopcoutoffset As Integer

    <JsonIgnore()>
    Public _asioout As ccAsioOut
    Private _asioinputs As List(Of WaveOutOptions)
    ''' <summary>
    ''' The setter also hands the same list to the current input when that input is an
    ''' AudioInputASIO, so the unit and the input keep one shared channel list. For any other input
    ''' type, or no input, only the field changes.
    ''' </summary>
    Public Property asioinputs As List(Of WaveOutOptions)
        Get
            Return _asioinputs
        End Get
        Set(value As List(Of WaveOutOptions))
            _asioinputs = value
            Dim input = TryCast(AudioInput, AudioInputASIO)
            If input IsNot Nothing Then input.AsioChannels = value
        End Set
    End Property

    Public asiooutputs As List(Of WaveOutOptions)
    Public asioplaystate As PlaybackState
    Public asioFramesPerBuffer As Integer
    Private _asioDriverName As String
    ''' <summary>
    ''' Guards _asioDriverName; ExecuteWithLock takes the same lock so that several steps can run as
    ''' one unit against the property.
    ''' </summary>
    Private ReadOnly nameLock As New Object
    Public Event SaveSettings As SaveSettingsEventHandler

    Public _tcpServerPort As New List(Of Integer), _tcpDataServerPort As New List(Of Integer)
    Public dataPortList As New List(Of dataChannel)
    Public _tcpServerData As tcpServerData
    Public _tcpServerDataList As New List(Of tcpServerData)
    Public BeginTCPServerThread As Thread
    Public BeginTCPDataServerThread As Thread
    Public defaultEncodingRate As Integer
    Public Event ReloadPlayer As ReloadPlayerEventHandler

    Public Event DebugMessage As DebugMessageEventHandler


    Public outLeftDB As Integer
    Public outRightDB As Integer
    Public inLeftDB As Integer
    Public inRightDB As Integer
    Private Timer1 As System.Timers.Timer
    Private counter As Integer
    Dim isSilent As Boolean
    Public WSControlPorts As New List(Of WSControl)
    Public WSStatusPorts As New List(Of WSStatus)
    Public ControlPorts As New List(Of AxiaControl)
    Public StatusPorts As New List(Of AxiaStatus)
    Public Event UpdateAxia As UpdateAxiaEventHandler
    Public Event UpdateWS As UpdateWSEventHandler
    Public Event UpdateEmber As UpdateEmberEventHandler
    Private axiagpiotimer As New System.Timers.Timer
    Public Event BroadcastMessage As BroadcastMessageEventHandler
    Public PostStreamingProvider As PostStreamingProvider


    Public StereoTool As StereoToolWrapper.StereoToolSampleProvider
    Public processorWebPort As String
    Public encoderProcessWebEnable As Boolean
    Public bypassAudioProcessor As Boolean
    Private _audioDelay As Integer

    'these allow the processor to be disabled in the Output dialog of the encoderunit gui
    Public internallyTriggered As Boolean
    ''' <summary>
    ''' Public for direct writes: assigning the field, as RestartProcessor does, skips the device
    ''' teardown and reopen that the ProcessorEnabled setter performs.
    ''' </summary>
    Public _processorEnabled As Boolean

    Public stereotoolLicence As String = ""
    Public HLSPackageManager As HLS.HLSPackager
    Public HLSBuffer As BufferedWaveProvider
    Public RTMPPackageManagers As New List(Of RtmpBufferPackager)
    Public RTMPBuffer As BufferedWaveProvider
    Public IcecastPackageManagers As New List(Of IcecastBufferPackager)
    Public IcecastBuffer As BufferedWaveProvider
    Public fingerprintlist As New List(Of FingerPrintAsset)
    <JsonIgnore()>
    Public FingerPrintProvider As FingerPrintIdentifier.FingerPrintingSampleProvider
    Public AudioInput As AudioInputInterface
    Public AudioInputSettings As New Dictionary(Of String, String)

    Private _ChannelMixMode As ccsAsio.ChannelMixMode


    Private _audioInputMode As AudioInputInterface.WaveInputMode
    Private _RTPBytesReceived As Long
    Private _RTPPacketsPerSecond As Integer
    Private _RTPSourceAddress As String
    Dim RTPPacketCounter As Integer
    Dim RTPBytesReceivedCounter As Long
    Dim RTPMetricsTimer As DateTime

    Public ReadOnly UnitMutex As New Mutex
    Public UnitWait As Boolean

    Public encodeTimer As CCSTimer.EventTimer
    Public sampleRateIn As sampleRateInCounter

    Public DiagWaveInCalls As Long
    Public DiagWaveInBytes As Long
    Public DiagWaveInLastUtc As DateTime

    Public DiagAsioTimerCalls As Long
    Public DiagAsioTimerBytes As Long
    Public DiagAsioTimerLastUtc As DateTime

    Public DiagHlsBufferAddCalls As Long
    Public DiagHlsBufferBytesAdded As Long
    Public DiagHlsBufferLastAddUtc As DateTime

    Public DiagWaveOutDataAvailableCalls As Long
    Public DiagPostStreamingBytes As Long

    Private ReadOnly _rand As New Random
    Public Property ChannelMixMode As ccsAsio.ChannelMixMode
        Get
            Return _ChannelMixMode
        End Get
        Set(value As ccsAsio.ChannelMixMode)
            _ChannelMixMode = value
        End Set
    End Property


    Property AudioInputMode As AudioInputInterface.WaveInputMode
        Get
            Return _audioInputMode
        End Get
        Set(value As AudioInputInterface.WaveInputMode)
            _audioInputMode = value
        End Set
    End Property

    Property RTPBytesReceived As Long
        Get
            Return _RTPBytesReceived
        End Get
        Set(value As Long)
            _RTPBytesReceived = value
        End Set
    End Property

    Property RTPPacketsPerSecond As Integer
        Get
            Return _RTPPacketsPerSecond
        End Get
        Set(value As Integer)
            _RTPPacketsPerSecond = value
        End Set
    End Property

    Property RTPSourceAddress As String
        Get
            Return _RTPSourceAddress
        End Get
        Set(value As String)
            _RTPSourceAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Runs the action while holding nameLock. Monitor locks are re-entrant on the same thread, so
    ''' the action may read or write asioDriverName without deadlocking. Other threads using the
    ''' property wait until the whole action finishes.
    ''' </summary>
    Public Sub ExecuteWithLock(ByVal action As Action)
        SyncLock nameLock
            action()
        End SyncLock
    End Sub


    Property asioDriverName As String
        Get
            SyncLock nameLock
                Return _asioDriverName
            End SyncLock
        End Get
        Set(value As String)
            SyncLock nameLock
                _asioDriverName = value
            End SyncLock
        End Set
    End Property


    ''' <summary>
    ''' Acts only on a real change. It asks AsioBuffer to delay by the new amount and sets its
    ''' setDelay flag. When AsioBuffer is Nothing, only the stored value changes.
    ''' </summary>
    Public Property AudioDelay As Integer
        Get
            Return _audioDelay
        End Get
        Set(value As Integer)
            If _audioDelay <> value Then
                If AsioBuffer IsNot Nothing Then
                    AsioBuffer.DelayBy(value)
                    AsioBuffer.circularBuffer.setDelay = True
                End If

            End If
            _audioDelay = value
        End Set
    End Property


    ''' <summary>
    ''' The new value is stored before CleanupDevices(False) and the reopen, so the reopened devices
    ''' see it. Setting the value the unit already holds does nothing.
    ''' </summary>
    Public Property ProcessorEnabled As Boolean
        Get
            Return _processorEnabled
        End Get
        Set(value As Boolean)
            If _processorEnabled <> value Then
                _processorEnabled = value
                CleanupDevices(False)
                ' so disabling in the Output Dialog will keep it disbabled after clening and reopening the audio device
                OpenAudioDevicesFromHttp()
            End If
        End Set
    End Property


    ''' <summary>
    ''' Forces the processor on without comparing the old value. It uses CleanupDevices(True) and
    ''' OpenAudioDevicesBase, a different path from the ProcessorEnabled setter. Writing the field
    ''' directly keeps the setter from running a second teardown and reopen.
    ''' </summary>
    Public Sub RestartProcessor()
        _processorEnabled = True
        CleanupDevices(True)
        OpenAudioDevicesBase()
    End Sub

    ''' <summary>
    ''' Boolean carried as a string. The getter returns CStr of the processor flag, or "False" when
    ''' there is no StereoTool or reading the flag throws.
    ''' </summary>
    Public Property ProcessorBypassed As String
        Get
            If StereoTool IsNot Nothing Then
                Try
                    Return CStr(StereoTool.ProcessorBypassed)
                Catch ex As Exception
                    Return CStr(False)
                End Try
            Else
                Return CStr(False)
            End If
        End Get
        Set(value As String)
            ' CBool accepts text such as "True" or "false" and numeric strings; any other text
            ' raises InvalidCastException before anything changes.
            Dim bypass As Boolean = CBool(value)
            ' The message goes out only on a change. It is a JSON array with one "audioprocessing"
            ' object that carries the unit GUID, licence state, CPU use and web port. "bypass"
            ' holds the caller's original string, so setting "true" sends "bypass": "true" and not
            ' a JSON boolean.
            If StereoTool.ProcessorBypassed <> bypass Then
                StereoTool.ProcessorBypassed = bypass
                Dim cmd As JArray = New JArray()
                Dim item = New JObject(
                        New JProperty("audioprocessing", New JObject(
                            New JProperty("encoder", EncoderUnitGuid),
                            New JProperty("bypass", value),
                            New JProperty("licenceFeaturesValid", StereoTool.stereotool.LicenceFeaturesValid),
                            New JProperty("licenceValid", StereoTool.stereotool.LicenceValid),
                            New JProperty("registeredTo", StereoTool.stereotool.RegisteredTo),
                            New JProperty("cpu", StereoTool.ProcessorCpuUsage),
                            New JProperty("webport", StereoTool.WebPort)
                        ))
                    )
                cmd.Add(item)

                RaiseEvent BroadcastMessage(cmd.ToString)
            End If
        End Set
    End Property

    ''' <summary>
    ''' 48000 matches the sample rate of _globalWaveFormat; feedSilence is passed through to the
    ''' processor unchanged.
    ''' </summary>
    Public Function GetProcessorLatency(feedSilence As Boolean) As Integer
        If StereoTool IsNot Nothing AndAlso StereoTool.stereotool IsNot Nothing Then
            Return StereoTool.stereotool.GetLatency(48000, feedSilence)
        Else
            Return -1   ' no tool, so nothing to measure
        End If
    End Function

    ''' <summary>
    ''' The name is always stored but is pushed to the processor only when StereoTool exists, the
    ''' name is not empty and processing is not bypassed. For example, "Pop" becomes &lt;application
    ''' folder&gt;\presets\Pop.sts. A preset chosen while bypassed stays stored and is not applied.
    ''' </summary>
    Public Property PresetSelected As String
        Get
            Return _presetselected
        End Get
        Set(value As String)
            _presetselected = value
            If StereoTool IsNot Nothing AndAlso value <> "" AndAlso StereoTool.ProcessorBypassed = False Then
                StereoTool.PresetSelected = IO.Path.Combine(My.Application.Info.DirectoryPath, "presets", value & ".sts")
            End If
        End Set
    End Property

    ''' <summary>
    ''' The result is typed Object. For WaveOut and WASAPI it is the player's PlaybackState, and
    ''' with no player in ASIO mode it is asioplaystate. In every other case it is the Boolean
    ''' False, so callers must handle both types. An existing player in ASIO mode also yields False.
    ''' </summary>
    ReadOnly Property GetPlayBackState As Object
        Get
            If _waveOut IsNot Nothing Then
                If WaveOutMode = WaveOutputMode.WaveOut Then
                    Return TryCast(_waveOut, WaveOutEvent).PlaybackState
                ElseIf WaveOutMode = WaveOutputMode.WASAPI Then
                    Return TryCast(_waveOut, WasapiOut).PlaybackState
                Else
                    Return False
                End If
            Else
                'playbackstate asio
                If WaveOutMode = WaveOutputMode.ASIO Then
                    Return asioplaystate
                Else
                    Return False
                End If
            End If

        End Get

    End Property

    ''' <summary>
    ''' Takes a group GUID. A value matching a group in EmailServerSettings.emailGroups is stored.
    ''' "-1" clears the group to an empty string. Any other value leaves the current group
    ''' unchanged.
    ''' </summary>
    Public Property EmailGroup As String
        Get
            Return _emailgroup
        End Get
        Set(value As String)
            Dim egroup As EmailGroup
            egroup = EmailServerSettings.emailGroups.Find(Function(eml) eml._guid = value)
            If egroup IsNot Nothing Then
                _emailgroup = egroup._guid
            Else
                If value = "-1" Then _emailgroup = ""
            End If
        End Set
    End Property


    Public Property WaveOutMode As WaveOutputMode
        Set(ByVal value As WaveOutputMode)
            _waveOutputMode = value
        End Set
        Get
            Return _waveOutputMode
        End Get
    End Property

    ''' <summary>
    ''' The setter takes a device name but the getter returns the resolved index as text. For
    ''' example, setting "Line In" may read back as "2".
    ''' </summary>
    Property WaveInDevice As String
        Set(ByVal value As String)
            If WaveOutMode = WaveOutputMode.WaveOut Then
                _waveinDeviceIndex = GetWaveInDeviceIndex(value)
            ElseIf WaveOutMode = WaveOutputMode.WASAPI Then
                _waveinDeviceIndex = GetWasapiInDeviceIndex(value)
            ElseIf WaveOutMode = WaveOutputMode.ASIO Then
                ' In ASIO mode the name is matched against asioinputs. A match sets both
                ' AudioInput.Index and the unit's index to the channel ID. No match keeps the
                ' previous index, yet the name below is still stored.
                Dim thisinput = asioinputs.Find(Function(w) w.outputName = value)
                If thisinput IsNot Nothing Then
                    AudioInput.Index = thisinput.ID
                    _waveinDeviceIndex = thisinput.ID
                End If
            End If
            _waveinDeviceID = value
            _waveinDeviceString = value
            ' A negative index skips the broadcast and the log. Otherwise, with playerid 3,
            ' clients receive "STATUS PLAYER_3.WAVEINDEVICE=Line In" followed by CRLF.
            If _waveinDeviceIndex > -1 Then
                tcpControl.broadcastmessage("STATUS PLAYER_" & playerid & ".WAVEINDEVICE=" & _waveinDeviceString + vbCrLf, "")
                logger.Info("Player_" & playerid & " WaveIn Device Changed: " & _waveinDeviceString)
            End If
        End Set
        Get
            Return CStr(_waveinDeviceIndex)
        End Get
    End Property

    ''' <summary>
    ''' Passes the name to AudioInput.InputName before resolving it through WaveInDevice, so
    ''' AudioInput must already be assigned.
    ''' </summary>
    Property WaveInDeviceID As String
        Set(ByVal value As String)
            AudioInput.InputName = value
            WaveInDevice = value
        End Set
        Get
            Return _waveinDeviceID
        End Get
    End Property

    ''' <summary>
    ''' Same pattern as WaveInDevice. In ASIO mode a matched output also sets asiooutputoffset to
    ''' the channel ID, and an unmatched name keeps the old index and offset.
    ''' </summary>
    Property WaveOutDevice As String
        Set(ByVal value As String)
            If _waveOutputMode = WaveOutputMode.WASAPI Then
                _waveoutDeviceIndex = GetWasapiOutDeviceIndex(value)
            ElseIf _waveOutputMode = WaveOutputMode.WaveOut Then
                _waveoutDeviceIndex = GetWaveOutDeviceIndex(value)
            ElseIf _waveOutputMode = WaveOutputMode.ASIO Then
                Dim thisoutput = asiooutputs.Find(Function(w) w.outputName = value)
                If thisoutput IsNot Nothing Then
                    asiooutputoffset = thisoutput.ID
                    _waveoutDeviceIndex = thisoutput.ID
                End If
            End If
            _waveoutDeviceID = value
            _waveoutDeviceString = value
            ' The index can be left over from an earlier device. An unmatched ASIO name therefore
            ' still broadcasts and logs when the earlier index was zero or above.
            If _waveoutDeviceIndex > -1 Then
                tcpControl.broadcastmessage("STATUS PLAYER_" & playerid & ".WAVEOUTDEVICE=" & _waveoutDeviceString + vbCrLf, "")
                logger.Info("Player_" & playerid & " WaveOut Device Changed: " & _waveoutDeviceString)
            End If
        End Set
        Get
            Return CStr(_waveoutDeviceIndex)
        End Get
    End Property
    ''' <summary>
    ''' Only delegates to WaveOutDevice; unlike WaveInDeviceID it does not touch AudioInput.
    ''' </summary>
    Public Property WaveOutDeviceID As String
        Set(ByVal value As String)
            WaveOutDevice = value
        End Set
        Get
            Return _waveoutDeviceID
        End Get
    End Property



    ''' <summary>
    ''' Stored as given, with no range check and no side effects on any buffer.
    ''' </summary>
    Public Property InternalDelayOffsetMS As Integer
        Set(ByVal value As Integer)
            _internalDelayOffsetMS = value
        End Set
        Get
            Return _internalDelayOffsetMS
        End Get
    End Property

End Class
