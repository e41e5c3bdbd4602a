' Builds, starts and tears down an encoder unit's audio path and its RTMP, Icecast and HLS
' outputs, and resolves audio device names to device indexes. The constructor loads recent
' sample-rate records into the input counter. StartLoad creates the two web encoders, opens the
' devices, starts every packager and announces the load as a JSON broadcast. CleanupDevices
' releases the audio path but keeps the packagers configured, while StopEncoderUnit also disposes
' the processor, the servers and every packager. Option Compare Text makes each plain string "="
' below case-insensitive, which the WaveIn and WaveOut name lookups rely on.
Option Compare Text

Imports System.IO.Ports
Imports RTMP
Imports NAudio
Imports NAudio.Wave
Imports ccsAsio
Imports System.Math
Imports System.IO
Imports log4net
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports EmberLib
Imports Icecast
Imports CleanStreamPrototypes
Imports ccsTimer
Imports System.Drawing
Imports LuaInterface
Imports LuaEngine.LuaInterpreter
Imports StereoToolWrapper
Imports System.Web.HttpUtility
Imports System.Xml.XPath
Imports System.Text.RegularExpressions
Imports MailKit
Imports MailKit.Net
Imports MimeKit

Partial Public Class EncoderUnit
    Implements IAudioDevice

    ''' <summary>
    ''' This only happens the first time as it is a an unsaved player.
    ''' </summary>
    Public Sub New(ByVal settings As EncoderUnitSettings, ByVal logger As ILog, ByRef lamelist As List(Of PlayerLameClass), ByVal playerid As Integer, ByRef email As EmailSettings)

        ' These fields are set before anything else runs because LoadSampleRateData builds its
        ' file name from playerid.
        Me.logger = logger
        Me.LameList = lamelist
        Me.playerid = playerid
        Me.EmailServerSettings = email


        UpdateSnakeModeGPO()

        ' On a first run there is no file yet, so this is Nothing, and Nothing is what the counter
        ' receives.
        Dim samplerates As List(Of sampleRateRecord) = LoadSampleRateData()

        ' The counter gets the class-wide CleanStream logger rather than the logger passed to this
        ' constructor.
        sampleRateIn = New sampleRateInCounter(_globalWaveFormat, CleanStreamService.CleanStream.logger, "SamplesWaveIn", samplerates, False)

    End Sub

    Public Sub Reload()

        ' Only the unit's GUID string is raised here; the rebuild is left to whatever handles
        ' ReloadPlayer.
        RaiseEvent ReloadPlayer(EncoderUnitGuid.ToString)

    End Sub

    Public Function LoadSampleRateData() As List(Of sampleRateRecord)

        Dim samplerates As New List(Of sampleRateRecord)
        ' For playerid 3 the file read is sampleRateData\encoder_3_samplerate.bin under the
        ' application directory.
        If File.Exists(My.Application.Info.DirectoryPath & "\sampleRateData\encoder_" & playerid & "_samplerate.bin") Then

            samplerates = Helpers.ReadFromBinaryFile(Of List(Of sampleRateRecord))(My.Application.Info.DirectoryPath & "\sampleRateData\encoder_" & playerid & "_samplerate.bin")
            ' Only records younger than one day survive, so a record taken 23 hours ago (0.96
            ' days) is kept and one taken 25 hours ago is dropped.
            Return samplerates.FindAll(Function(x) DateTime.UtcNow.Subtract(x.recordedTimeUTC).TotalDays < 1)
        Else
            ' A missing file gives Nothing rather than an empty list, so callers must test for
            ' Nothing.
            Return Nothing
        End If


    End Function

    Public Sub StartLoad()
        'load the encoder, starts when cleanstream connects to encodercontrolServer

        logger.Info("Encoder_" & playerid & " New EncoderUnit: " & Me.EncoderUnitName & "," & Me.EncoderUnitGuid.ToString)


        ' The pre-delay and post-delay signals each get their own encoder, fixed at 48 kHz, 16-bit
        ' stereo with the V9 preset. CleanupDevices disposes both, so they are rebuilt on every
        ' start.
        predelayencoder = New webencoder(New WaveFormat(48000, 16, 2), LAMEPreset.V9, defaultEncodingRate)
        postdelayencoder = New webencoder(New WaveFormat(48000, 16, 2), LAMEPreset.V9, defaultEncodingRate)


        ' The input handler is attached only when the devices opened, and the attachment goes
        ' through Execute with 300 rather than being made inline.
        If OpenAudioDevices() Then

            Execute(AddressOf AddAudioInHandler, 300)

        End If

        ' The packagers start whether or not the devices opened, since they are kept across
        ' CleanupDevices.
        RTMPPackageManagers.ForEach(Sub(x) x.StartPackager())

        IcecastPackageManagers.ForEach(Sub(x) x.StartPackager())

        ' Both the manager and its Outputs are checked, because LoadPackageManager may never have
        ' been called for this unit.
        If HLSPackageManager IsNot Nothing Then

            If HLSPackageManager.Outputs IsNot Nothing Then
                HLSPackageManager.Outputs.ToList().ForEach(Sub(x) x.Init())

            End If

        End If

        Dim broadcastmessage As JArray = New JArray

        ' The message is a one-element array, shaped as [{"encoderloaded": <guid>}].
        broadcastmessage.Add(New JObject(New JProperty("encoderloaded", Me.EncoderUnitGuid)))
        RaiseEvent BroadcastMessage(broadcastmessage.ToString)

    End Sub

    ''' <summary>
    ''' Releases the input first, then the output, encoders, meters, fingerprint provider and
    ''' buffers. cleanUpProcessor defaults to False, so StereoTool survives a device rebuild unless
    ''' the caller asks otherwise.
    ''' </summary>
    Private Sub CleanupDevices(Optional ByVal cleanUpProcessor As Boolean = False)


        Try

            If _waveIn IsNot Nothing Then

                ' The TypeOf checks keep a mode that does not match the real device type from
                ' casting to Nothing; such a device is still disposed below.
                Select Case AudioInputMode

                    Case AudioInputInterface.WaveInputMode.WAVEIN
                        If TypeOf _waveIn Is WaveInEvent Then
                            ' The handler is removed before StopRecording, so buffers raised while
                            ' capture winds down no longer reach this unit.
                            RemoveHandler TryCast(_waveIn, WaveInEvent).DataAvailable, AddressOf Me.waveIn_DataAvailable


                            TryCast(_waveIn, WaveInEvent).StopRecording()

                        End If

                    Case AudioInputInterface.WaveInputMode.WASAPI
                        If TypeOf _waveIn Is NAudio.CoreAudioApi.WasapiCapture Then

                            RemoveHandler TryCast(_waveIn, NAudio.CoreAudioApi.WasapiCapture).DataAvailable, AddressOf Me.waveIn_DataAvailable

                            TryCast(_waveIn, NAudio.CoreAudioApi.WasapiCapture).StopRecording()

                        End If

                    Case AudioInputInterface.WaveInputMode.RTP
                        If TypeOf _waveIn Is RTPAudio.RTPAudioReceiver Then

                            ' RTP input feeds a different handler, waveInEvent_DataAvailable, so
                            ' that is the one detached here.
                            RemoveHandler TryCast(_waveIn, RTPAudio.RTPAudioReceiver).DataAvailable, AddressOf Me.waveInEvent_DataAvailable

                            TryCast(_waveIn, RTPAudio.RTPAudioReceiver).StopRecording()

                            ' The RTP statistics are zeroed so that a new receiver starts from
                            ' empty counts and no source address.
                            RTPBytesReceived = 0
                            RTPBytesReceivedCounter = 0
                            RTPPacketsPerSecond = 0
                            RTPPacketCounter = 0
                            RTPSourceAddress = ""

                        End If

                End Select
                _waveIn.Dispose()
                _waveIn = Nothing

            End If
        Catch ex As Exception

            logger.Error("Player_" & playerid & " CleanupDevices _waveIn Error: " & ex.Message)
        End Try


        If cleanUpProcessor Then
            If StereoTool IsNot Nothing Then
                StereoTool.Dispose()
                StereoTool = Nothing
            End If
        End If

        If _waveOut IsNot Nothing Then


            ' Errors from Stop are logged only at Debug level, and Dispose below runs whether or
            ' not Stop succeeded.
            Try
                If TypeOf _waveOut Is WaveOutEvent Then
                    TryCast(_waveOut, WaveOutEvent).Stop()
                ElseIf TypeOf _waveOut Is WasapiOut Then
                    TryCast(_waveOut, WasapiOut).Stop()
                End If

            Catch ex As Exception
                logger.Debug("Player_" & playerid & " Error stopping _waveOut: " & ex.Message)

            End Try
            _waveOut.Dispose()
            _waveOut = Nothing
        End If

        If predelayencoder IsNot Nothing Then
            predelayencoder.Dispose()
            predelayencoder = Nothing
        End If
        If postdelayencoder IsNot Nothing Then
            postdelayencoder.Dispose()
            postdelayencoder = Nothing
        End If


        ' The meters, the ASIO buffer, the aggregator and the sample channel are only dropped by
        ' reference, not disposed.
        If AsioBuffer IsNot Nothing Then
            AsioBuffer = Nothing
        End If


        If _predelaymeter IsNot Nothing Then
            _predelaymeter = Nothing
        End If

        If _postdelaymeter IsNot Nothing Then
            _postdelaymeter = Nothing
        End If

        If FingerPrintProvider IsNot Nothing Then
            ' Detaching FingerPrintMatched before Dispose means the provider holds no further
            ' reference back to this unit.
            RemoveHandler FingerPrintProvider.FingerPrintMatched, AddressOf FingerPrintMatched
            FingerPrintProvider.Dispose()
            FingerPrintProvider = Nothing
        End If


        If inputSampleAggregator IsNot Nothing Then
            inputSampleAggregator = Nothing
        End If

        If sampleChannel IsNot Nothing Then
            sampleChannel = Nothing
        End If

        ' RTMP and Icecast buffers are emptied but their packagers stay in the lists, so StartLoad
        ' can restart them; the HLS buffer is dropped outright.
        RTMPPackageManagers.ForEach(Sub(x) x.ClearBuffer())
        IcecastPackageManagers.ForEach(Sub(x) x.ClearBuffer())
        If HLSBuffer IsNot Nothing Then
            HLSBuffer.ClearBuffer()
            HLSBuffer = Nothing
        End If

    End Sub


    ''' <summary>
    ''' Teardown order: the GPIO timer first, then devices and processor, then the data and TCP
    ''' servers, and the packagers last. After this every output count property returns 0, because
    ''' both lists are empty.
    ''' </summary>
    Public Sub StopEncoderUnit()

        axiagpiotimer.Stop()
        axiagpiotimer.Dispose()
        ' The processor goes too: a stopped unit is dropped or reloaded, and a kept processor would go
        ' on saving its preset over the reloaded one's.
        CleanupDevices(True)
        CleanUpDataServer()
        CleanUpTcpServers()

        For i As Integer = 0 To RTMPPackageManagers.Count - 1
            ' Each entry has its inner packager disposed and its buffer cleared and released
            ' before the lists are emptied below.
            RTMPPackageManagers(i).rtmpPackager.Dispose()
            RTMPPackageManagers(i).rtmpBuffer.ClearBuffer()
            RTMPPackageManagers(i).rtmpBuffer = Nothing
        Next


        For i As Integer = 0 To IcecastPackageManagers.Count - 1
            IcecastPackageManagers(i).icecastPackager.Dispose()
            IcecastPackageManagers(i).icecastBuffer.ClearBuffer()
            IcecastPackageManagers(i).icecastBuffer = Nothing
        Next


        ' The lists are cleared only after both loops, so the indexes used inside them stay valid.
        RTMPPackageManagers.Clear()

        IcecastPackageManagers.Clear()


        If HLSPackageManager IsNot Nothing Then
            HLSPackageManager.Dispose()
            HLSPackageManager = Nothing
        End If


    End Sub

    Public Sub SaveSetting()

        RaiseEvent SaveSettings()

    End Sub

    ''' <summary>
    ''' The asset joins the unit's list and, while the audio path runs, is matched from now on; a
    ''' path built without assets gets its fingerprint provider now.
    ''' </summary>
    Public Sub AddFingerPrint(ByVal asset As FingerPrintAsset)
        ' An asset whose id is already listed is ignored, so an id never appears twice. When there
        ' is no provider and no post-delay meter, the asset is only stored for later.
        If fingerprintlist.Exists(Function(x) x.id = asset.id) Then Exit Sub
        fingerprintlist.Add(asset)
        If FingerPrintProvider IsNot Nothing Then
            FingerPrintProvider.AddFingerPrint(asset.hash)
        ElseIf PostStreamingProvider IsNot Nothing AndAlso _postdelaymeter IsNot Nothing Then
            ' The post-delay meter is rebuilt on the new provider's wave output, so the provider
            ' sits in the audio chain ahead of the meter.
            If CreateFingerPrintProvider() Then CreatePostDelayMeter(FingerPrintProvider.ToWaveProvider())
        End If
    End Sub
    Public Sub RemoveFingerPrint(ByVal id As Guid)
        ' The provider is kept even when this empties the list.
        fingerprintlist.RemoveAll(Function(x) x.id = id)
        If FingerPrintProvider IsNot Nothing Then FingerPrintProvider.RemoveFingerPrint(id)
    End Sub

    Public Sub RTMPPackageManager()


    End Sub

    ''' <summary>
    ''' Counts sockets in the AckReceived state across all RTMP packagers. Two packagers with 3 and
    ''' 2 sockets, of which 1 and 2 are acknowledged, give 3.
    ''' </summary>
    Public ReadOnly Property RtmpOutputConnected As Integer
        Get

            Dim connected As Integer = 0

            For i As Integer = 0 To RTMPPackageManagers.Count - 1
                For j As Integer = 0 To RTMPPackageManagers(i).rtmpPackager.RTMPSockets.Length - 1
                    If RTMPPackageManagers(i).rtmpPackager.RTMPSockets(j).State = RTMP.RTMPSocket.ClientState.AckReceived Then
                        connected = connected + 1

                    End If

                Next

            Next

            Return connected

        End Get
    End Property

    Public ReadOnly Property OutputConnected As Integer
        Get

            ' Sums the RTMP and Icecast AckReceived counts; it is the connected counterpart of
            ' OutputTotal.
            Return RtmpOutputConnected + IcecastOutputConnected

        End Get
    End Property

    Public ReadOnly Property RtmpOutputTotal As Integer
        Get

            Dim total As Integer = 0

            For i As Integer = 0 To RTMPPackageManagers.Count - 1

                total = total + RTMPPackageManagers(i).rtmpPackager.RTMPSockets.Length

            Next

            Return total

        End Get
    End Property

    Public ReadOnly Property OutputTotal As Integer
        Get

            ' Recomputes RtmpOutputTotal plus IcecastOutputTotal directly. With 5 RTMP sockets and
            ' 2 Icecast sockets it returns 7, connected or not.
            Dim total As Integer = 0

            For i As Integer = 0 To RTMPPackageManagers.Count - 1

                total = total + RTMPPackageManagers(i).rtmpPackager.RTMPSockets.Length

            Next

            For i As Integer = 0 To IcecastPackageManagers.Count - 1

                total = total + IcecastPackageManagers(i).icecastPackager.IcecastSockets.Length

            Next

            Return total

        End Get
    End Property

    Public Sub AddRTMPPackager(ByVal packager As RTMPBufferPackager)
        ' The handler finds the packager by id when the event fires, not when it is subscribed.
        ' JsonConvert.SerializeObject returns a string, so the socket appears in the broadcast as
        ' a JSON string value rather than a nested object.
        AddHandler packager.SocketStateChanged, Sub(packagerid As Integer, socket As RTMPSocket, e As EventArgs)

                                                    Dim broadcastmessage As JArray = New JArray
                                                    broadcastmessage.Add(New JObject(New JProperty("rtmp", New JObject(New JProperty("encoderGuid", Me.EncoderUnitGuid.ToString), New JProperty("rtmpSocket", JsonConvert.SerializeObject(socket)), New JProperty("rtmpPackager", Http.GetJSONObjectParseErrors(RTMPPackageManagers.Find(Function(x) x.id = packagerid)))))))

                                                    RaiseEvent BroadcastMessage(broadcastmessage.ToString)

                                                End Sub

        ' The handler is attached before the packager joins the list.
        RTMPPackageManagers.Add(packager)

    End Sub

    Public Sub RemoveRTMPPackager(ByVal id As Integer)

        ' An unknown id is ignored; a found packager is disposed before it leaves the list.
        Dim packager As RTMPBufferPackager = RTMPPackageManagers.Find(Function(x) x.id = id)

        If packager IsNot Nothing Then
            packager.Dispose()
            RTMPPackageManagers.Remove(packager)
        End If


    End Sub

    Public Sub AddRtmpPackagerOutput(ByVal id As Integer, ByVal socket As RTMP.RTMPSocket)

        Dim packager As RTMPBufferPackager = RTMPPackageManagers.Find(Function(x) x.id = id)

        ' Sockets for an unknown packager id are silently dropped.
        If packager IsNot Nothing Then
            packager.AddOutput(socket)

        End If

    End Sub

    Public Sub RemoveRtmpPackagerOutput(ByVal id As Integer, ByVal socketid As Integer)

        Dim packager As RTMPBufferPackager = RTMPPackageManagers.Find(Function(x) x.id = id)

        If packager IsNot Nothing Then

            ' Socket ids are compared by their string forms, so an Id of 7 matches a socketid of
            ' 7. DeleteOutput is called only when the socket is really present.
            If packager.rtmpPackager.RTMPSockets.ToList.Find(Function(x) x.Id.ToString = socketid.ToString) IsNot Nothing Then
                packager.DeleteOutput(socketid)
            End If

        End If

    End Sub

    Public ReadOnly Property IcecastOutputConnected As Integer
        Get

            ' Icecast mirror of RtmpOutputConnected; only sockets in the AckReceived state count.
            Dim connected As Integer = 0

            For i As Integer = 0 To IcecastPackageManagers.Count - 1
                For j As Integer = 0 To IcecastPackageManagers(i).icecastPackager.IcecastSockets.Length - 1

                    If IcecastPackageManagers(i).icecastPackager.IcecastSockets(j).State = Icecast.IcecastSocket.ClientState.AckReceived Then

                        connected += 1

                    End If

                Next

            Next

            Return connected

        End Get
    End Property

    Public ReadOnly Property IcecastOutputTotal As Integer
        Get

            ' Every Icecast socket counts, whatever its state.
            Dim total As Integer = 0

            For i As Integer = 0 To IcecastPackageManagers.Count - 1

                total = total + IcecastPackageManagers(i).icecastPackager.IcecastSockets.Length

            Next

            Return total

        End Get
    End Property


    Public ReadOnly Property Id As Integer Implements IAudioDevice.Id
        Get
            ' Through IAudioDevice the unit is identified by playerid and named by
            ' EncoderUnitName.
            Return playerid
        End Get
    End Property
    Public ReadOnly Property Name As String Implements IAudioDevice.Name
        Get
            Return EncoderUnitName
        End Get
    End Property

    Public Sub AddIcecastPackager(ByVal packager As IcecastBufferPackager)
        ' Same as the RTMP handler but keyed "icecast"; the socket again becomes a JSON string
        ' inside the message.
        AddHandler packager.SocketStateChanged, Sub(packagerid As Integer, socket As Icecast.IcecastSocket, e As EventArgs)

                                                    Dim broadcastmessage As JArray = New JArray
                                                    broadcastmessage.Add(New JObject(New JProperty("icecast", New JObject(New JProperty("encoderGuid", Me.EncoderUnitGuid.ToString), New JProperty("icecastSocket", JsonConvert.SerializeObject(socket)), New JProperty("icecastPackager", Http.GetJSONObjectParseErrors(IcecastPackageManagers.Find(Function(x) x.id = packagerid)))))))

                                                    RaiseEvent BroadcastMessage(broadcastmessage.ToString)

                                                End Sub

        IcecastPackageManagers.Add(packager)

    End Sub

    Public Sub RemoveIcecastPackager(ByVal id As Integer)

        ' An unknown id is ignored; a found packager is disposed, then removed.
        Dim packager As IcecastBufferPackager = IcecastPackageManagers.Find(Function(x) x.id = id)

        If packager IsNot Nothing Then
            packager.Dispose()
            IcecastPackageManagers.Remove(packager)
        End If


    End Sub

    Public Sub AddIcecastPackagerOutput(ByVal id As Integer, ByVal socket As Icecast.IcecastSocket)

        Dim packager As IcecastBufferPackager = IcecastPackageManagers.Find(Function(x) x.id = id)

        If packager IsNot Nothing Then
            packager.AddOutput(socket)

        End If

    End Sub

    Public Sub RemoveIcecastPackagerOutput(ByVal id As Integer, ByVal socketid As Integer)

        Dim packager As IcecastBufferPackager = IcecastPackageManagers.Find(Function(x) x.id = id)

        If packager IsNot Nothing Then

            ' Same string-form id match as the RTMP removal, so DeleteOutput only sees sockets
            ' that exist.
            If packager.icecastPackager.IcecastSockets.ToList.Find(Function(x) x.Id.ToString = socketid.ToString) IsNot Nothing Then
                packager.DeleteOutput(socketid)
            End If

        End If

    End Sub

    Public Sub LoadPackageManager(ByVal name As String, Optional ByVal segmentlength As Integer = 5, Optional ByVal segmentcount As Integer = 10)

        ' Replaces any existing HLS packager. This must run before AddEncoders and any Add*Outputs
        ' call, since they all use HLSPackageManager directly.
        HLSPackageManager = New HLS.HLSPackager(name)

        Dim segmentDuration As TimeSpan = TimeSpan.FromSeconds(segmentlength)

        HLSPackageManager.MediaSegmentDuration = segmentDuration
        HLSPackageManager.MediaSegmentCount = segmentcount
        HLSPackageManager.Enabled = True
        ' The id is offset by 1000, so player 4's HLS packager gets id 1004.
        HLSPackageManager.Id = 1000 + playerid

    End Sub

    Public Sub AddEncoders(ByVal enc As CodecProfile, ByVal bitrate As Integer, Optional ByVal SegmentCount As Integer = 10, Optional ByVal SegmentLengthSeconds As Integer = 5)


        ' Adds one codec and bitrate pair to the packager that LoadPackageManager created.
        HLSPackageManager.AddEncoding(enc, bitrate)

    End Sub

    Public Sub AddFileOutputs(ByVal dest As String, ByVal enabled As Boolean, ByVal name As String)

        ' The file output is added without Init; StartLoad's pass over Outputs calls Init on it.
        HLSPackageManager.AddOutput(New HLS.HLSFileOutput(dest) With {.Enabled = enabled, .Name = name})

    End Sub
    Public Sub AddSFTPOutputs(ByVal dest As String, ByVal enabled As Boolean, ByVal name As String, ByVal password As String, ByVal username As String, ByVal port As Integer, ByVal baseaddress As String)

        Dim sftpoutput As New HLS.HLSSFTPOutput With {.BaseAddress = baseaddress, .Enabled = enabled, .Name = name, .Password = password, .UserName = username, .Port = port, .OutputDirectory = dest}
        ' Initialised before it is added, as the S3 output is: adding it writes the master playlist.
        sftpoutput.Init()
        HLSPackageManager.AddOutput(sftpoutput)

    End Sub

    Public Sub AddFTPOutputs(ByVal dest As String, ByVal enabled As Boolean, ByVal name As String, ByVal password As String, ByVal username As String, ByVal port As Integer, ByVal baseaddress As String)

        Dim ftpoutput As New HLS.HLSFTPOutput With {.BaseAddress = baseaddress, .Enabled = enabled, .Name = name, .Password = password, .UserName = username, .Port = port, .OutputDirectory = dest}
        ftpoutput.Init()
        HLSPackageManager.AddOutput(ftpoutput)

    End Sub
    Public Sub AddWebDavOutputs(ByVal dest As String, ByVal enabled As Boolean, ByVal name As String, ByVal password As String, ByVal username As String, ByVal baseaddress As String)

        ' The base address and dest are joined with no separator, so the base must end with one
        ' unless dest starts with one.
        Dim davoutput As New HLS.HLSWebDavOutput With {.BaseAddress = baseaddress & dest, .Enabled = enabled, .Name = name, .Password = password, .UserName = username}
        davoutput.Init()
        HLSPackageManager.AddOutput(davoutput)

    End Sub
    Public Sub AddS3Outputs(ByVal region As String, ByVal bucketname As String, ByVal bucketpath As String, ByVal accesskey As String, ByVal secretkey As String, ByVal name As String, ByVal enabled As Boolean)

        ' The region is handed over as a plain string, and the access and secret keys are stored
        ' on the output as given.
        Dim s3output As New HLS.HLSS3Output With {.RegionEndpoint = region, .Enabled = enabled, .Name = name, .BucketName = bucketname, .S3Directory = bucketpath, .S3AccessKey = accesskey, .S3SecretKey = secretkey}

        s3output.Init()

        HLSPackageManager.AddOutput(s3output)

    End Sub

    Private Sub updateInputMeters(ByVal sender As Object, ByVal e As ccsAsio.MaxSampleEventArgs)

        ' Each channel's peak sample becomes a meter value between MinDb and MaxDb; CInt rounds
        ' those bounds to whole decibels.
        inLeftDB = Helpers.GetMeterValue(e.MaxSampleLeft, CInt(MinDb), CInt(MaxDb))
        inRightDB = Helpers.GetMeterValue(e.MaxSampleRight, CInt(MinDb), CInt(MaxDb))

    End Sub

    Public Function GetWaveInDeviceIndex(ByVal deviceName As String) As Integer


        ' Stays -1 for an empty name, for no match, or when every device query throws.
        GetWaveInDeviceIndex = -1

        If String.IsNullOrEmpty(deviceName) Then Exit Function

        deviceName = deviceName.Trim()

        For i As Integer = 0 To NAudio.Wave.WaveIn.DeviceCount - 1
            Try
                ' Names are trimmed on both sides and compared with "=", which Option Compare Text
                ' makes case-insensitive, so "USB Audio " matches "usb audio". Only whole-name
                ' matches count, unlike the WASAPI lookup.
                Dim devName As String = If(NAudio.Wave.WaveIn.GetCapabilities(i).ProductName, "").Trim()
                If devName = deviceName Then
                    Return i
                End If
            Catch
            End Try
        Next i


    End Function

    ''' <summary>
    ''' Returns an index into the active WASAPI capture devices, matched by friendly name.
    ''' Returns -1 if no match is found.
    ''' </summary>
    Public Function GetWasapiInDeviceIndex(ByVal deviceName As String) As Integer

        Return FindWasapiDeviceIndex(NAudio.CoreAudioApi.DataFlow.Capture, deviceName, Nothing)

    End Function

    ''' <summary>
    ''' Capture device lookup that matches by DeviceID first (if found), then by FriendlyName.
    ''' </summary>
    Public Function GetWasapiInDeviceIndexById(ByVal deviceId As String, ByVal friendlyName As String) As Integer

        Return FindWasapiDeviceIndex(NAudio.CoreAudioApi.DataFlow.Capture, friendlyName, deviceId)

    End Function

    Public Function GetWaveOutDeviceIndex(ByVal deviceName As String) As Integer


        GetWaveOutDeviceIndex = -1

        If String.IsNullOrEmpty(deviceName) Then Exit Function

        ' Only WaveOut mode searches by name; ASIO, and any other mode, returns -1.
        Select Case _waveOutputMode
            Case waveoutputmode.WaveOut

                deviceName = deviceName.Trim()

                For i As Integer = 0 To NAudio.Wave.WaveOut.DeviceCount - 1
                    Try
                        Dim devName As String = If(NAudio.Wave.WaveOut.GetCapabilities(i).ProductName, "").Trim()
                        If devName = deviceName Then
                            Return i
                        End If
                    Catch
                    End Try
                Next i

                'default
                GetWaveOutDeviceIndex = -1
            Case waveoutputmode.ASIO

                'default
                GetWaveOutDeviceIndex = -1

        End Select


    End Function

    ''' <summary>
    ''' Playback (render) counterpart to GetWasapiInDeviceIndex. Returns an index
    ''' into the active WASAPI render devices.
    ''' </summary>
    Public Function GetWasapiOutDeviceIndex(ByVal deviceName As String) As Integer

        Return FindWasapiDeviceIndex(NAudio.CoreAudioApi.DataFlow.Render, deviceName, Nothing)

    End Function

    ''' <summary>
    ''' DeviceID-aware render lookup mirroring GetWasapiInDeviceIndexById.
    ''' </summary>
    Public Function GetWasapiOutDeviceIndexById(ByVal deviceId As String, ByVal friendlyName As String) As Integer

        Return FindWasapiDeviceIndex(NAudio.CoreAudioApi.DataFlow.Render, friendlyName, deviceId)

    End Function

    ''' <summary>
    ''' Shared WASAPI device-index resolver. Enumerates the active devices of the
    ''' given flow, matching by DeviceID first, then exact FriendlyName, then
    ''' substring FriendlyName. Returns -1 if nothing matches.
    ''' </summary>
    Private Function FindWasapiDeviceIndex(ByVal flow As NAudio.CoreAudioApi.DataFlow, ByVal friendlyName As String, ByVal deviceId As String) As Integer

        Try

            Dim enumerator As New NAudio.CoreAudioApi.MMDeviceEnumerator()
            ' The index returned is a position in this list of active devices at call time, so it
            ' only means something against that same enumeration.
            Dim devices As List(Of NAudio.CoreAudioApi.MMDevice) = enumerator.EnumerateAudioEndPoints(flow, NAudio.CoreAudioApi.DeviceState.Active).ToList()

            If Not String.IsNullOrEmpty(deviceId) Then
                For i As Integer = 0 To devices.Count - 1
                    ' A DeviceID match wins over any name match, so a renamed device is still
                    ' found by its id.
                    If String.Equals(devices(i).ID, deviceId, StringComparison.OrdinalIgnoreCase) Then
                        Return i
                    End If
                Next
            End If

            If Not String.IsNullOrEmpty(friendlyName) Then

                Dim targetName As String = friendlyName.Trim()

                ''exact friendly name match
                For i As Integer = 0 To devices.Count - 1
                    Dim devName As String = devices(i).FriendlyName.Trim()
                    If String.Equals(devName, targetName, StringComparison.OrdinalIgnoreCase) Then
                        Return i
                    End If
                Next

                ''substring friendly name match
                For i As Integer = 0 To devices.Count - 1
                    Dim devName As String = devices(i).FriendlyName
                    If devName.IndexOf(targetName, StringComparison.OrdinalIgnoreCase) >= 0 Then
                        Return i
                    End If
                Next

            End If

            Return -1

        Catch ex As Exception
            ' An enumeration failure is logged and gives -1, the same result as no match.
            If logger IsNot Nothing Then
                logger.Error("Player_" & playerid & " WASAPI device lookup failed: " & ex.Message)
            End If
            Return -1
        End Try

    End Function


End Class
