' Holds the settings for one audio input source (ASIO, WaveIn, WASAPI or RTP) and converts them to
' and from two forms: a flat string dictionary with lowercase keys and a nested JObject with one
' sub-object per source type. FromDictionary and ToDictionary form one pair, and FromJObject and
' ToJObject form another; within each pair, the reader takes back what the writer produces for the
' active Mode. Mode decides which group of properties the dictionary methods and ToJObject touch,
' while FromJObject fills every group it finds. Missing or unparsable values leave the property
' defaults in place, and both readers send the mix mode through ParseChannelMixMode.
Imports Newtonsoft.Json.Linq

Public Class AudioInputConfig
    ''' <summary>
    ''' ASIO is also the mode FromJObject keeps when "mode" is absent or cannot be parsed.
    ''' </summary>
    Public Property Mode As AudioInputInterface.WaveInputMode = AudioInputInterface.WaveInputMode.ASIO
    Public Property FriendlyName As String = ""
    ''' <summary>
    ''' With no initializer this starts at the enum's zero value, which the parsers then pass as
    ''' their fallback.
    ''' </summary>
    Public Property ChannelMixMode As ccsAsio.ChannelMixMode
    Public Property AsioDriverName As String = ""
    Public Property AsioInputChannelName As String = ""
    Public Property AsioOutputChannelName As String = ""
    Public Property AsioInputChannelId As Integer = 0
    Public Property AsioOutputChannelId As Integer = 0
    Public Property WaveInDeviceName As String = ""
    Public Property WaveOutDeviceName As String = ""
    Public Property WasapiInputDeviceName As String = ""
    Public Property WasapiOutputDeviceName As String = ""
    Public Property WasapiInputDeviceId As String = ""
    Public Property WasapiOutputDeviceId As String = ""
    Public Property RtpBindAddress As String = "0.0.0.0"
    Public Property RtpMulticastAddress As String = ""
    Public Property RtpMulticastPort As Integer = 5004

    ''' <summary>
    ''' A null dictionary yields a config with only Mode set. Keys are matched exactly, so they must
    ''' be the lowercase names ToDictionary writes.
    ''' </summary>
    Public Shared Function FromDictionary(mode As AudioInputInterface.WaveInputMode, settings As Dictionary(Of String, String)) As AudioInputConfig
        Dim cfg As New AudioInputConfig() With {.Mode = mode}
        If settings Is Nothing Then
            Return cfg
        End If
        ' A missing key maps to "", so the parse steps below treat absent and empty values alike.
        Dim getValue As Func(Of String, String) = Function(key)
                                                      Return If(settings.ContainsKey(key), settings(key), "")
                                                  End Function

        cfg.FriendlyName = getValue("friendlyname")

        cfg.ChannelMixMode = ParseChannelMixMode(getValue("channelmixmode"), cfg.ChannelMixMode)

        Select Case mode
            Case AudioInputInterface.WaveInputMode.ASIO
                cfg.AsioDriverName = getValue("drivername")
                cfg.AsioInputChannelName = getValue("inputname")
                cfg.AsioOutputChannelName = getValue("outputname")
                Dim inputId As Integer
                ' A missing or non-numeric "inputchannel" fails TryParse and leaves the id at 0.
                If Integer.TryParse(getValue("inputchannel"), inputId) Then
                    cfg.AsioInputChannelId = inputId
                End If
                Dim outputId As Integer
                If Integer.TryParse(getValue("outputchannel"), outputId) Then
                    cfg.AsioOutputChannelId = outputId
                End If
            Case AudioInputInterface.WaveInputMode.WAVEIN
                ' "inputdevice" wins whenever the key exists, even with an empty value. Only when
                ' it is absent is "inputname" used, so {"inputname":"Mic 1"} gives
                ' WaveInDeviceName "Mic 1".
                cfg.WaveInDeviceName = If(settings.ContainsKey("inputdevice"), settings("inputdevice"), getValue("inputname"))
                cfg.WaveOutDeviceName = getValue("outputdevice")
            Case AudioInputInterface.WaveInputMode.WASAPI
                cfg.WasapiInputDeviceName = If(settings.ContainsKey("inputdevice"), settings("inputdevice"), getValue("inputname"))
                cfg.WasapiOutputDeviceName = getValue("outputdevice")
                cfg.WasapiInputDeviceId = getValue("inputdeviceid")
                cfg.WasapiOutputDeviceId = getValue("outputdeviceid")
            Case AudioInputInterface.WaveInputMode.RTP
                Dim bind = getValue("bindaddress")
                If Not String.IsNullOrEmpty(bind) Then
                    cfg.RtpBindAddress = bind
                End If
                cfg.RtpMulticastAddress = getValue("multicastaddress")
                Dim portValue As Integer
                ' An unparsable port keeps 5004. The range is not checked, so "70000" is stored as
                ' given.
                If Integer.TryParse(getValue("multicastport"), portValue) Then
                    cfg.RtpMulticastPort = portValue
                End If
        End Select

        Return cfg
    End Function

    ''' <summary>
    ''' Writes only the keys for the current Mode, under the names FromDictionary reads, so
    ''' FromDictionary(Mode, ToDictionary()) restores the active settings. Optional names left out
    ''' when empty read back as "" anyway.
    ''' </summary>
    Public Function ToDictionary() As Dictionary(Of String, String)
        Dim dict As New Dictionary(Of String, String)
        If Not String.IsNullOrEmpty(FriendlyName) Then
            dict("friendlyname") = FriendlyName
        End If

        ' Always written as the member name, which ParseChannelMixMode accepts back.
        dict("channelmixmode") = ChannelMixMode.ToString()

        Select Case Mode
            Case AudioInputInterface.WaveInputMode.ASIO
                dict("drivername") = AsioDriverName
                dict("inputname") = AsioInputChannelName
                If Not String.IsNullOrEmpty(AsioOutputChannelName) Then
                    dict("outputname") = AsioOutputChannelName
                End If
                ' Channel ids are written even when 0, and the RTP fields below are written
                ' unconditionally, including an empty multicast address.
                dict("inputchannel") = AsioInputChannelId.ToString()
                dict("outputchannel") = AsioOutputChannelId.ToString()
            Case AudioInputInterface.WaveInputMode.WAVEIN
                dict("inputdevice") = WaveInDeviceName
                If Not String.IsNullOrEmpty(WaveOutDeviceName) Then
                    dict("outputdevice") = WaveOutDeviceName
                End If
            Case AudioInputInterface.WaveInputMode.WASAPI
                dict("inputdevice") = WasapiInputDeviceName
                If Not String.IsNullOrEmpty(WasapiOutputDeviceName) Then
                    dict("outputdevice") = WasapiOutputDeviceName
                End If
                If Not String.IsNullOrEmpty(WasapiInputDeviceId) Then
                    dict("inputdeviceid") = WasapiInputDeviceId
                End If
                If Not String.IsNullOrEmpty(WasapiOutputDeviceId) Then
                    dict("outputdeviceid") = WasapiOutputDeviceId
                End If
            Case AudioInputInterface.WaveInputMode.RTP
                dict("bindaddress") = RtpBindAddress
                dict("multicastaddress") = RtpMulticastAddress
                dict("multicastport") = RtpMulticastPort.ToString()
        End Select

        Return dict
    End Function

    ''' <summary>
    ''' Always writes mode, friendlyName and channelMixMode, then only the sub-object that matches
    ''' Mode. Ids and the port go out as JSON integers, not strings.
    ''' </summary>
    Public Function ToJObject() As JObject
        Dim json As New JObject()
        json("mode") = Mode.ToString()
        json("friendlyName") = FriendlyName
        json("channelMixMode") = ChannelMixMode.ToString()
        Select Case Mode
            Case AudioInputInterface.WaveInputMode.ASIO
                json("asio") = New JObject(New JProperty("driverName", AsioDriverName),
                                           New JProperty("inputChannelName", AsioInputChannelName),
                                           New JProperty("outputChannelName", AsioOutputChannelName),
                                           New JProperty("inputChannelId", AsioInputChannelId),
                                           New JProperty("outputChannelId", AsioOutputChannelId))
            Case AudioInputInterface.WaveInputMode.WAVEIN
                json("waveIn") = New JObject(New JProperty("inputDevice", WaveInDeviceName),
                                             New JProperty("outputDevice", WaveOutDeviceName))
            Case AudioInputInterface.WaveInputMode.WASAPI
                json("wasapi") = New JObject(New JProperty("inputDevice", WasapiInputDeviceName),
                                             New JProperty("outputDevice", WasapiOutputDeviceName),
                                             New JProperty("inputDeviceId", WasapiInputDeviceId),
                                             New JProperty("outputDeviceId", WasapiOutputDeviceId))
            Case AudioInputInterface.WaveInputMode.RTP
                json("rtp") = New JObject(New JProperty("bindAddress", RtpBindAddress),
                                          New JProperty("multicastAddress", RtpMulticastAddress),
                                          New JProperty("multicastPort", RtpMulticastPort))
        End Select
        Return json
    End Function

    ''' <summary>
    ''' A null argument yields all defaults. Every sub-object present is read whatever the mode, so
    ''' a JObject that carries several groups fills all of them.
    ''' </summary>
    Public Shared Function FromJObject(j As JObject) As AudioInputConfig
        Dim cfg As New AudioInputConfig()
        If j Is Nothing Then
            Return cfg
        End If

        Dim modeValue As AudioInputInterface.WaveInputMode
        ' The text is upper-cased before a case-sensitive TryParse, so "wasapi" matches WASAPI,
        ' while anything unrecognised leaves the ASIO default.
        If j("mode") IsNot Nothing AndAlso System.Enum.TryParse(j("mode").ToString().ToUpperInvariant(), modeValue) Then
            cfg.Mode = modeValue
        End If

        If j("friendlyName") IsNot Nothing Then
            cfg.FriendlyName = j("friendlyName").ToString()
        End If

        If j("channelMixMode") IsNot Nothing Then
            cfg.ChannelMixMode = ParseChannelMixMode(j("channelMixMode").ToString(), cfg.ChannelMixMode)
        End If

        Dim asioJson = TryCast(j("asio"), JObject)
        If asioJson IsNot Nothing Then
            ' The null-conditional with If turns a missing property into "".
            cfg.AsioDriverName = If(asioJson("driverName")?.ToString(), "")
            cfg.AsioInputChannelName = If(asioJson("inputChannelName")?.ToString(), "")
            cfg.AsioOutputChannelName = If(asioJson("outputChannelName")?.ToString(), "")
            If asioJson("inputChannelId") IsNot Nothing Then
                cfg.AsioInputChannelId = Newtonsoft.Json.Linq.Extensions.Value(Of Integer)(asioJson("inputChannelId"))
            End If
            If asioJson("outputChannelId") IsNot Nothing Then
                cfg.AsioOutputChannelId = Newtonsoft.Json.Linq.Extensions.Value(Of Integer)(asioJson("outputChannelId"))
            End If
        End If

        Dim waveInJson = TryCast(j("waveIn"), JObject)
        If waveInJson IsNot Nothing Then
            cfg.WaveInDeviceName = If(waveInJson("inputDevice")?.ToString(), "")
            cfg.WaveOutDeviceName = If(waveInJson("outputDevice")?.ToString(), "")
        End If

        Dim wasapiJson = TryCast(j("wasapi"), JObject)
        If wasapiJson IsNot Nothing Then
            cfg.WasapiInputDeviceName = If(wasapiJson("inputDevice")?.ToString(), "")
            cfg.WasapiOutputDeviceName = If(wasapiJson("outputDevice")?.ToString(), "")
            cfg.WasapiInputDeviceId = If(wasapiJson("inputDeviceId")?.ToString(), "")
            cfg.WasapiOutputDeviceId = If(wasapiJson("outputDeviceId")?.ToString(), "")
        End If

        Dim rtpJson = TryCast(j("rtp"), JObject)
        If rtpJson IsNot Nothing Then
            cfg.RtpBindAddress = If(rtpJson("bindAddress")?.ToString(), "0.0.0.0")
            cfg.RtpMulticastAddress = If(rtpJson("multicastAddress")?.ToString(), "")
            If rtpJson("multicastPort") IsNot Nothing Then
                cfg.RtpMulticastPort = Newtonsoft.Json.Linq.Extensions.Value(Of Integer)(rtpJson("multicastPort"))
            End If
        End If

        Return cfg
    End Function

    ''' <summary>
    ''' Matches names case-insensitively and returns the fallback for null, empty or unknown text.
    ''' IsDefined is needed because TryParse also accepts numeric strings: "99" parses but is
    ''' rejected unless 99 is a declared member.
    ''' </summary>
    Public Shared Function ParseChannelMixMode(value As String, fallback As ccsAsio.ChannelMixMode) As ccsAsio.ChannelMixMode
        Dim parsed As ccsAsio.ChannelMixMode
        If Not String.IsNullOrEmpty(value) AndAlso System.Enum.TryParse(value, True, parsed) AndAlso System.Enum.IsDefined(GetType(ccsAsio.ChannelMixMode), parsed) Then
            Return parsed
        End If

        Return fallback
    End Function
End Class
