' Builds a nested JSON snapshot of the encoder's live state for inspection, broadcasts the audio
' processor's status as a JSON message, and runs an action after a delay. GetDiagnostics fills one
' JObject section by section, and most sections sit in their own Try, so a failure in one leaves
' the rest intact and usually adds an "...Error" or "error" key instead. Identity, configuration,
' pipeline, device, buffer, meter and counter values are read while holding AudioLock. The HLS,
' packager and RTP sections are read after the lock is released. BroadcastProcessorStatus hands
' its text to listeners of the BroadcastMessage event, and Execute waits with Task.Delay instead
' of blocking a thread.
Imports CleanStreamPrototypes
Imports ccsTimer
Imports Newtonsoft.Json.Linq
Partial Public Class EncoderUnit
    Implements IAudioDevice

    ''' <summary>
    ''' Builds a diagnostic snapshot of the live encoder state.
    ''' </summary>
    Public Function GetDiagnostics() As Newtonsoft.Json.Linq.JObject
        ' The result is filled incrementally and returned even when several sections failed, so
        ' callers must expect missing keys alongside error keys.
        Dim result As New Newtonsoft.Json.Linq.JObject()
        ' Only reads up to the end of the counters section happen under AudioLock, so those values
        ' stay consistent with any code that takes the same lock; everything after End SyncLock is
        ' read without it.
        SyncLock AudioLock
            ' --- Identity ---
            Try
                ' If one of these reads throws, keys already written stay in result and
                ' identityError is added next to them.
                result("encoderGuid") = EncoderUnitGuid.ToString()
                result("encoderName") = EncoderUnitName
                result("playerid") = playerid
                result("processorEnabled") = ProcessorEnabled
                result("audioDelayMs") = AudioDelay
            Catch ex As Exception
                result("identityError") = ex.Message
            End Try

            ' --- Audio configuration ---
            Try
                ' On failure neither GetAudioConfig nor ToJObject leaves a partial entry: the
                ' audioConfig key is absent and audioConfigError holds the message.
                result("audioConfig") = GetAudioConfig().ToJObject()
            Catch ex As Exception
                result("audioConfigError") = ex.Message
            End Try

            ' --- Audio pipeline state ---
            Dim audioSection As New Newtonsoft.Json.Linq.JObject()
            ' audioSection is attached to result after the Try whether or not it succeeded, so a
            ' failure shows as an "error" key inside audio next to the keys written before it.
            Try
                audioSection("audioInputMode") = AudioInputMode.ToString()
                audioSection("waveOutMode") = WaveOutMode.ToString()
                ' If(x, "") turns a null string into an empty one, so these keys always hold a
                ' JSON string rather than null.
                audioSection("asioDriverName") = If(asioDriverName, "")
                audioSection("waveinDeviceIndex") = _waveinDeviceIndex
                audioSection("waveoutDeviceIndex") = _waveoutDeviceIndex
                audioSection("waveinDeviceString") = If(_waveinDeviceString, "")
                audioSection("waveoutDeviceString") = If(_waveoutDeviceString, "")

                ' Wave format
                If _globalWaveFormat IsNot Nothing Then
                    ' Formats as rate/bits/channels plus the encoding name, e.g. a 48000 Hz,
                    ' 16-bit stereo format gives "48000/16/2" followed by the encoding; both wave
                    ' format keys are omitted when no format is set.
                    audioSection("globalWaveFormat") = $"{_globalWaveFormat.SampleRate}/{_globalWaveFormat.BitsPerSample}/{_globalWaveFormat.Channels} {_globalWaveFormat.Encoding}"
                    audioSection("globalAvgBytesPerSec") = _globalWaveFormat.AverageBytesPerSecond
                End If

                ' Active audio input
                If AudioInput IsNot Nothing Then
                    ' The type key uses the runtime class name of the input object, not the
                    ' declared type.
                    Dim inputSect As New Newtonsoft.Json.Linq.JObject()
                    inputSect("type") = AudioInput.GetType().Name
                    inputSect("inputName") = If(AudioInput.InputName, "")
                    inputSect("friendlyName") = If(AudioInput.FriendlyName, "")
                    inputSect("index") = AudioInput.Index
                    audioSection("audioInput") = inputSect
                Else
                    ' The key is still written, so consumers see audioInput as JSON null rather
                    ' than a missing key.
                    audioSection("audioInput") = Nothing
                End If

                ' Audio input settings dictionary
                Dim settingsSect As New Newtonsoft.Json.Linq.JObject()
                ' A null settings dictionary yields an empty object, and null values inside it are
                ' written as empty strings.
                If AudioInputSettings IsNot Nothing Then
                    For Each kvp As KeyValuePair(Of String, String) In AudioInputSettings
                        settingsSect(kvp.Key) = If(kvp.Value, "")
                    Next
                End If
                audioSection("audioInputSettings") = settingsSect

                ' ASIO device counts
                audioSection("asioInputsCount") = If(asioinputs Is Nothing, -1, asioinputs.Count)
                ' A count of -1 marks a list that is not set, distinct from an existing but empty
                ' list, which reports 0.
                audioSection("asioOutputsCount") = If(asiooutputs Is Nothing, -1, asiooutputs.Count)
            Catch ex As Exception
                audioSection("error") = ex.Message
            End Try
            result("audio") = audioSection

            ' --- Device status ---
            Dim deviceSection As New Newtonsoft.Json.Linq.JObject()
            Try
                Dim waveInSect As New Newtonsoft.Json.Linq.JObject()
                ' Each device gets an exists flag plus its runtime type name, with an empty type
                ' string when the device is null.
                waveInSect("exists") = (_waveIn IsNot Nothing)
                waveInSect("type") = If(_waveIn Is Nothing, "", _waveIn.GetType().Name)
                deviceSection("waveIn") = waveInSect

                Dim waveOutSect As New Newtonsoft.Json.Linq.JObject()
                waveOutSect("exists") = (_waveOut IsNot Nothing)
                waveOutSect("type") = If(_waveOut Is Nothing, "", _waveOut.GetType().Name)
                deviceSection("waveOut") = waveOutSect
            Catch ex As Exception
                deviceSection("error") = ex.Message
            End Try
            result("devices") = deviceSection

            ' --- Pipeline & buffer occupancy ---
            Dim pipelineSection As New Newtonsoft.Json.Linq.JObject()
            Try
                ' ASIO buffer
                Dim asioSect As New Newtonsoft.Json.Linq.JObject()
                ' CInt converts to Integer; a value beyond Integer range throws OverflowException,
                ' which the section's Catch records as pipeline error.
                asioSect("exists") = (AsioBuffer IsNot Nothing)
                If AsioBuffer IsNot Nothing Then
                    asioSect("bufferedBytes") = CInt(AsioBuffer.BufferedBytes)
                    asioSect("bufferLength") = CInt(AsioBuffer.BufferLength)
                    asioSect("delayOffsetMs") = CInt(AsioBuffer.DelayOffset)
                    ' This inner Try means a failure computing BufferedDuration drops only this
                    ' key, not the whole pipeline section; 1.5 s of buffered audio is reported as
                    ' 1500.
                    Try
                        asioSect("bufferedDurationMs") = CInt(AsioBuffer.BufferedDuration.TotalMilliseconds)
                    Catch
                    End Try
                End If
                pipelineSection("asioBuffer") = asioSect

                ' Pre/post delay encoders
                pipelineSection("predelayEncoder") = (predelayencoder IsNot Nothing)
                ' These entries record only whether each component is set, as booleans, and say
                ' nothing about its state.
                pipelineSection("postdelayEncoder") = (postdelayencoder IsNot Nothing)

                ' Meters
                pipelineSection("predelayMeter") = (_predelaymeter IsNot Nothing)
                pipelineSection("postdelayMeter") = (_postdelaymeter IsNot Nothing)

                ' Post-streaming provider
                pipelineSection("postStreamingProvider") = (PostStreamingProvider IsNot Nothing)

                ' Stereo tool
                pipelineSection("stereoTool") = (StereoTool IsNot Nothing)

                ' HLS buffer
                Dim hlsBufSect As New Newtonsoft.Json.Linq.JObject()
                ' Same shape as the ASIO buffer entry, plus the overflow flag and the buffer's own
                ' format.
                hlsBufSect("exists") = (HLSBuffer IsNot Nothing)
                If HLSBuffer IsNot Nothing Then
                    hlsBufSect("bufferedBytes") = CInt(HLSBuffer.BufferedBytes)
                    hlsBufSect("bufferLength") = CInt(HLSBuffer.BufferLength)
                    Try
                        hlsBufSect("bufferedDurationMs") = CInt(HLSBuffer.BufferedDuration.TotalMilliseconds)
                    Catch
                    End Try
                    hlsBufSect("discardOnOverflow") = HLSBuffer.DiscardOnBufferOverflow
                    ' Unlike globalWaveFormat, this string omits the encoding name, e.g.
                    ' "44100/16/2".
                    If HLSBuffer.WaveFormat IsNot Nothing Then
                        hlsBufSect("waveFormat") = $"{HLSBuffer.WaveFormat.SampleRate}/{HLSBuffer.WaveFormat.BitsPerSample}/{HLSBuffer.WaveFormat.Channels}"
                    End If
                End If
                pipelineSection("hlsBuffer") = hlsBufSect
            Catch ex As Exception
                pipelineSection("error") = ex.Message
            End Try
            result("pipeline") = pipelineSection

            ' --- Audio meters (current peak dB values) ---
            Try
                Dim meterSect As New Newtonsoft.Json.Linq.JObject()
                ' Meter levels are copied as stored; no conversion to or from dB happens here.
                meterSect("inLeftDB") = inLeftDB
                meterSect("inRightDB") = inRightDB
                meterSect("outLeftDB") = outLeftDB
                meterSect("outRightDB") = outRightDB
                result("meters") = meterSect
            Catch ex As Exception
                result("metersError") = ex.Message
            End Try

            ' --- Audio callback counters ---
            Try
                Dim cntSect As New Newtonsoft.Json.Linq.JObject()
                cntSect("waveInCalls") = DiagWaveInCalls
                cntSect("waveInBytes") = DiagWaveInBytes
                ' DateTime.MinValue marks a callback that has never run: the timestamp becomes
                ' "never" and the age -1. Otherwise the "o" format gives a round-trip ISO 8601
                ' string, and the age is whole seconds since then, rounded by CInt, so 2.6 s
                ' reports 3. DateTime.Subtract ignores Kind, so the age is only right if the
                ' stored time is UTC.
                cntSect("waveInLastUtc") = If(DiagWaveInLastUtc = DateTime.MinValue, "never", DiagWaveInLastUtc.ToString("o"))
                cntSect("waveInSecondsSince") = If(DiagWaveInLastUtc = DateTime.MinValue, -1, CInt(DateTime.UtcNow.Subtract(DiagWaveInLastUtc).TotalSeconds))
                cntSect("waveOutDataAvailableCalls") = DiagWaveOutDataAvailableCalls
                cntSect("postStreamingBytes") = DiagPostStreamingBytes
                cntSect("asioTimerCalls") = DiagAsioTimerCalls
                cntSect("asioTimerBytes") = DiagAsioTimerBytes
                cntSect("asioTimerLastUtc") = If(DiagAsioTimerLastUtc = DateTime.MinValue, "never", DiagAsioTimerLastUtc.ToString("o"))
                cntSect("asioTimerSecondsSince") = If(DiagAsioTimerLastUtc = DateTime.MinValue, -1, CInt(DateTime.UtcNow.Subtract(DiagAsioTimerLastUtc).TotalSeconds))
                ' The HLS buffer counters follow the same never/-1 convention as the wave-in and
                ' ASIO timer counters above.
                cntSect("hlsBufferAddCalls") = DiagHlsBufferAddCalls
                cntSect("hlsBufferBytesAdded") = DiagHlsBufferBytesAdded
                cntSect("hlsBufferLastAddUtc") = If(DiagHlsBufferLastAddUtc = DateTime.MinValue, "never", DiagHlsBufferLastAddUtc.ToString("o"))
                cntSect("hlsBufferSecondsSince") = If(DiagHlsBufferLastAddUtc = DateTime.MinValue, -1, CInt(DateTime.UtcNow.Subtract(DiagHlsBufferLastAddUtc).TotalSeconds))
                result("counters") = cntSect
            Catch ex As Exception
                result("countersError") = ex.Message
            End Try
        End SyncLock

        ' --- HLS ---
        Dim hlsSection As New Newtonsoft.Json.Linq.JObject()
        ' An exception anywhere in this Try, including inside the encoder or output loops, drops
        ' the encoders and outputs arrays not yet attached and leaves only the keys already
        ' written plus "error".
        Try
            hlsSection("exists") = (HLSPackageManager IsNot Nothing)
            If HLSPackageManager IsNot Nothing Then
                hlsSection("name") = HLSPackageManager.Name
                hlsSection("enabled") = HLSPackageManager.Enabled
                hlsSection("internallyTriggered") = HLSPackageManager.InternallyTriggered
                ' TimeSpans are reported as doubles: a 6-second segment gives 6.0, and a retention
                ' of one and a half days gives 36 hours.
                hlsSection("mediaSegmentDuration") = HLSPackageManager.MediaSegmentDuration.TotalSeconds
                hlsSection("mediaSegmentCount") = HLSPackageManager.MediaSegmentCount
                hlsSection("archiveRetentionHours") = HLSPackageManager.ArchiveRetention.TotalHours

                ' HLS encoders
                Dim encSects As New Newtonsoft.Json.Linq.JArray()
                If HLSPackageManager.Encoders IsNot Nothing Then
                    For Each enc As HLS.HLSEncoder In HLSPackageManager.Encoders
                        Dim encSect As New Newtonsoft.Json.Linq.JObject()
                        encSect("id") = enc.Id
                        encSect("name") = enc.Name
                        encSect("profile") = enc.Profile.ToString()
                        encSect("bitrate") = enc.Bitrate
                        encSect("enabled") = enc.Enabled
                        encSect("segmentCount") = enc.SegmentCount
                        ' Only the sizes of the segment collections are reported; the segments
                        ' themselves are not serialized.
                        encSect("currentSegments") = enc.CurrentSegments.Count
                        encSect("oldSegments") = enc.OldSegments.Count
                        encSect("currentSegmentIndex") = enc.CurrentSegmentIndex
                        encSect("mediaSegmentDuration") = enc.MediaSegmentDuration.TotalSeconds
                        encSect("hasSilenceAsset") = (enc.SilenceAssetData IsNot Nothing)
                        encSects.Add(encSect)
                    Next
                End If
                hlsSection("encoders") = encSects

                ' HLS outputs
                Dim outputSects As New Newtonsoft.Json.Linq.JArray()
                If HLSPackageManager.Outputs IsNot Nothing Then
                    For Each output As HLS.IHLSOutput In HLSPackageManager.Outputs
                        Dim outSect As New Newtonsoft.Json.Linq.JObject()
                        outSect("id") = output.Id
                        outSect("name") = output.Name
                        outSect("type") = output.GetType().Name
                        outSect("enabled") = output.Enabled
                        ' Surface type-specific properties via reflection
                        Dim propNames As String() = {"OutputDirectory", "BaseAddress", "BucketName", "S3Directory", "Port", "UserName"}
                        For Each pName As String In propNames
                            ' The per-property Try means a throwing getter or an ambiguous match
                            ' skips only that one key, not the output or the section.
                            Try
                                Dim pInfo = output.GetType().GetProperty(pName)
                                If pInfo IsNot Nothing Then
                                    Dim val = pInfo.GetValue(output, Nothing)
                                    If val IsNot Nothing Then
                                        ' The key is the name with its first letter lowercased, so
                                        ' "BucketName" becomes "bucketName" and "S3Directory"
                                        ' becomes "s3Directory"; values are stored as strings, so
                                        ' a port of 8080 appears as "8080".
                                        outSect(Char.ToLower(pName(0)) & pName.Substring(1)) = val.ToString()
                                    End If
                                End If
                            Catch
                            End Try
                        Next
                        outputSects.Add(outSect)
                    Next
                End If
                hlsSection("outputs") = outputSects
            End If
        Catch ex As Exception
            hlsSection("error") = ex.Message
        End Try
        result("hls") = hlsSection

        ' --- RTMP encoders ---
        Try
            ' RTMP and Icecast share one outer Try, while each manager has its own inner Try. One
            ' bad manager therefore still yields an entry holding an error key, and the others are
            ' unaffected.
            Dim rtmpSect As New Newtonsoft.Json.Linq.JArray()
            If RTMPPackageManagers IsNot Nothing Then
                For Each mgr As RtmpBufferPackager In RTMPPackageManagers
                    Dim mgrSect As New Newtonsoft.Json.Linq.JObject()
                    Try
                        mgrSect("id") = mgr.rtmpPackager.Id
                        mgrSect("name") = mgr.rtmpPackager.Name
                        mgrSect("enabled") = mgr.rtmpPackager.Enabled
                        mgrSect("internallyTriggered") = mgr.rtmpPackager.InternallyTriggered
                        mgrSect("bitrate") = mgr.rtmpPackager.Bitrate
                    Catch ex As Exception
                        mgrSect("error") = ex.Message
                    End Try
                    rtmpSect.Add(mgrSect)
                Next
            End If
            ' If the Icecast part then fails outside a per-manager Try, rtmp is already in result
            ' and packagersError is added beside it.
            result("rtmp") = rtmpSect

            ' --- Icecast encoders ---
            Dim icecastSect As New Newtonsoft.Json.Linq.JArray()
            If IcecastPackageManagers IsNot Nothing Then
                For Each mgr As IcecastBufferPackager In IcecastPackageManagers
                    Dim mgrSect As New Newtonsoft.Json.Linq.JObject()
                    Try
                        mgrSect("id") = mgr.icecastPackager.Id
                        mgrSect("name") = mgr.icecastPackager.Name
                        mgrSect("enabled") = mgr.icecastPackager.Enabled
                        mgrSect("internallyTriggered") = mgr.icecastPackager.InternallyTriggered
                        mgrSect("bitrate") = mgr.icecastPackager.Bitrate
                    Catch ex As Exception
                        mgrSect("error") = ex.Message
                    End Try
                    icecastSect.Add(mgrSect)
                Next
            End If
            result("icecast") = icecastSect
        Catch ex As Exception
            result("packagersError") = ex.Message
        End Try

        ' --- RTP ---
        Try
            Dim rtpSect As New Newtonsoft.Json.Linq.JObject()
            ' This Catch is empty, so a failure leaves the rtp key absent with no error entry at
            ' all.
            rtpSect("bytesReceived") = RTPBytesReceived
            rtpSect("packetsPerSecond") = RTPPacketsPerSecond
            rtpSect("sourceAddress") = If(RTPSourceAddress, "")
            result("rtp") = rtpSect
        Catch
        End Try

        ' The returned object is never Nothing; with no sections succeeding it still holds their
        ' error entries.
        Return result
    End Function

    ''' <summary>
    ''' StereoTool and its stereotool member are read without null checks, so this must only be
    ''' called once both are set; otherwise the exception reaches the caller and no message is
    ''' raised.
    ''' </summary>
    Private Sub BroadcastProcessorStatus()
        Dim processorUpdate As JArray = New JArray()
        ' The payload is an array holding one object whose only property, "audioprocessing",
        ' carries the encoder GUID, the bypass state, both licence flags, the registration name
        ' and the CPU usage.
        processorUpdate.Add(New JObject(New JProperty("audioprocessing", New JObject(New JProperty("encoder", EncoderUnitGuid), New JProperty("bypass", StereoTool.ProcessorBypassed), New JProperty("licenceFeaturesValid", StereoTool.stereotool.LicenceFeaturesValid), New JProperty("licenceValid", StereoTool.stereotool.LicenceValid), New JProperty("registeredTo", StereoTool.stereotool.RegisteredTo), New JProperty("cpu", StereoTool.ProcessorCpuUsage)))))
        ' JToken.ToString produces indented JSON text, and that string is what every
        ' BroadcastMessage handler receives.
        RaiseEvent BroadcastMessage(processorUpdate.ToString)
    End Sub

    ''' <summary>
    ''' Replaces Thread().Sleep() to avoid Thread.Abort
    ''' </summary>
    ''' <param name="timeoutInMilliseconds"></param>
    ''' <returns>Task</returns>
    Public Async Function Execute(action As Action, timeoutInMilliseconds As Integer) As Task
        ' Clamping keeps the delay at one millisecond or more: Task.Delay treats -1 as an infinite
        ' wait and throws for lower values, so 0, -1 and -50 all become a 1 ms delay here.
        If timeoutInMilliseconds < 1 Then timeoutInMilliseconds = 1
        Await Task.Delay(timeoutInMilliseconds)
        ' The action runs after the delay, without any thread being blocked during the wait. It
        ' resumes on the captured SynchronizationContext if there is one, otherwise on a
        ' thread-pool thread, and an exception it throws faults the returned Task.
        action()
    End Function


End Class
