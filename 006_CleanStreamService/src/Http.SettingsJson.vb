#Region "Imports"

Imports System.Net.Sockets
Imports System.Web
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Linq
Imports Newtonsoft.Json
Imports System.Xml
Imports System.IO.Ports
Imports MailKit.Net.Smtp
Imports MailKit
Imports MailKit.Security
Imports MimeKit
Imports System.Data.SqlClient
Imports System.Web.Script.Serialization
Imports LiteDB.Document
Imports LiteDB
Imports System.Management
Imports Quartz
Imports Quartz.Impl
Imports HttpMultipartParser
Imports NAudio.Dsp
Imports Newtonsoft.Json.Serialization
Imports System.Linq

#End Region


Partial Public Class Http


    '--------------------------------------------------------------
    '        Definitions
    '--------------------------------------------------------------


    Private Function buildJsonArray_settings(Optional ByVal ccextend As ExtendedCookie = Nothing) As String
        ' Builds the settings payload as one indented JSON array whose elements are each an object
        ' holding a single named property, so a client finds a setting by its key rather than by
        ' position. If anything throws, the message is logged and, because the Catch returns
        ' nothing, the function returns Nothing instead of JSON.
        Try
            '--------------------------------------------------------------------
            '        Build encoderunits
            '--------------------------------------------------------------------
            Dim settingsArray As New JArray
            ' Collects one {"File": name} entry per preset file found in the presets folder.
            Dim presetsArray As New JArray
            ' Holds one {ID, Name} entry per email group, in the order of
            ' EmailServerSettings.emailGroups.
            Dim emailGroupsArray As New JArray
            ' Holds one entry per blade in service.wheatstoneblades, with its live connection
            ' status.
            Dim bladesArray As New JArray
            ' Holds exactly one object: the mail server settings built below.
            Dim emailSettingsArray As New JArray

            Dim emailServerObj As New JObject
            emailServerObj.Add(New JProperty("auth", EmailServerSettings.Server.auth))

            emailServerObj.Add(New JProperty("mailfrom", EmailServerSettings.Server.mailfrom))

            emailServerObj.Add(New JProperty("audioSend", EmailServerSettings.Server.sendAudio))

            emailServerObj.Add(New JProperty("server", EmailServerSettings.Server.server))

            emailServerObj.Add(New JProperty("serverport", EmailServerSettings.Server.port))

            emailServerObj.Add(New JProperty("user", EmailServerSettings.Server.user))


            ' The password goes out as Base64 of its ASCII bytes, so "abc" becomes "YWJj".
            ' Characters outside ASCII are replaced during encoding and do not come back
            ' unchanged.
            emailServerObj.Add(New JProperty("password", Convert.ToBase64String(System.Text.Encoding.ASCII.GetBytes(EmailServerSettings.Server.pass))))

            emailSettingsArray.Add(emailServerObj)

            For i = 0 To EmailServerSettings.emailGroups.Count - 1
                Dim emailGroupObj As New JObject
                emailGroupObj.Add(New JProperty("ID", EmailServerSettings.emailGroups(i)._guid))
                emailGroupObj.Add(New JProperty("Name", EmailServerSettings.emailGroups(i).groupname))
                emailGroupsArray.Add(emailGroupObj)
            Next


            ' Each entry pairs a Key, which holds the blade's stored details (guid, name, SLIO
            ' count, model, version), with a Value, which holds the connection (address and
            ' IsConnected).
            For Each blade In service.wheatstoneblades
                Dim bladeObj As New JObject
                bladeObj.Add(New JProperty("guid", blade.Key._guid))
                bladeObj.Add(New JProperty("name", blade.Key.name))
                bladeObj.Add(New JProperty("address", blade.Value.address))
                bladeObj.Add(New JProperty("sliocount", blade.Key.sliocount))
                bladeObj.Add(New JProperty("model", blade.Key.model))
                bladeObj.Add(New JProperty("version", blade.Key.version))
                ' Status is sent as text: "connected" or "disconnected".
                bladeObj.Add(New JProperty("status", If(blade.Value.IsConnected, "connected", "disconnected")))

                bladesArray.Add(bladeObj)
            Next


            '----------------------------------
            ' Get all presets
            '----------------------------------
            Dim directory As String = My.Application.Info.DirectoryPath & "\presets"
            ' Directory.GetFiles throws if the presets folder does not exist. That lands in the
            ' Catch, so the whole method returns Nothing.
            Dim presetFiles As String() = System.IO.Directory.GetFiles(directory, "*.sts")
            For i = 0 To presetFiles.Count - 1
                Dim file As FileInfo = My.Computer.FileSystem.GetFileInfo(presetFiles(i))
                Dim fileName As String = file.Name
                ' Replace strips ".sts" wherever it appears in the name, so "Rock.sts" is listed
                ' as "Rock".
                Dim presetObj As New JObject(New JProperty("File", fileName.Replace(".sts", "")))
                presetsArray.Add(presetObj)
            Next


            ' Each unit adds its own element {"EncoderUnit": [unitObject]} to settingsArray, so
            ' two units give two such elements, each wrapping a one-item array.
            For i = 0 To EncoderUnit.Count - 1


                Dim waveInArray As New JArray
                Dim waveOutArray As New JArray
                Dim encoderUnitArray As New JArray
                Dim tcpControlPorts As New JArray
                Dim tcpDataPorts As New JArray
                Dim tcpClientDataPorts As New JArray


                ' These start as Nothing so that, in ASIO mode with no ASIO output object, both
                ' device lists stay empty instead of failing.
                Dim inputDevices = Nothing
                Dim outputDevices = Nothing
                Dim StereoToolObj = Nothing
                Dim RTMPPackagerString As String
                Dim IcePackagerString As String


                '--------------------------------------------------------------------
                '        Build Input and output devices
                '--------------------------------------------------------------------
                If service.waveMode = CleanStreamService.EncoderUnit.WaveOutputMode.ASIO Then
                    If Not service._asioout Is Nothing Then
                        ' ASIO inputs and outputs are read for this unit's own driver name, so
                        ' units with different drivers list different devices.
                        inputDevices = service._asioout.GetInputs(EncoderUnit(i).asioDriverName)
                        outputDevices = service._asioout.GetOutputs(EncoderUnit(i).asioDriverName)
                    End If
                ElseIf service.waveMode = CleanStreamService.EncoderUnit.WaveOutputMode.WaveOut Then
                    inputDevices = Helpers.GetWaveInDevices()
                    outputDevices = Helpers.GetWaveOutDevices()
                Else
                    ' Any other wave mode sends empty device lists.
                    inputDevices = New List(Of WaveOutOptions)
                    outputDevices = New List(Of WaveOutOptions)
                End If


                If Not inputDevices Is Nothing Then
                    For y = 0 To inputDevices.Count - 1
                        Dim WaveInObj As New JObject
                        ' "ID" is the device's index in the list, and "GUID" carries the device's
                        ' own ID.
                        WaveInObj.Add(New JProperty("ID", y))
                        WaveInObj.Add(New JProperty("Name", inputDevices(y).FriendlyName))
                        WaveInObj.Add(New JProperty("GUID", inputDevices(y).ID))

                        waveInArray.Add(WaveInObj)
                    Next
                End If


                If Not outputDevices Is Nothing Then
                    For y = 0 To outputDevices.Count - 1
                        Dim waveOutDeviceObj As New JObject
                        waveOutDeviceObj.Add(New JProperty("ID", y))
                        waveOutDeviceObj.Add(New JProperty("Name", outputDevices(y).FriendlyName))
                        waveOutDeviceObj.Add(New JProperty("GUID", outputDevices(y).ID))

                        waveOutArray.Add(waveOutDeviceObj)
                    Next
                End If

                '-----------------------------------------------------------------------
                ' TCP Data Ports
                '-----------------------------------------------------------------------
                Dim dataPorts = EncoderUnit(i).GetTcpDataPorts()
                ' Only the port number of each TCP data port is sent.
                For z = 0 To dataPorts.Count - 1
                    Dim dataobj As New JObject(New JProperty("port", dataPorts(z).port))


                    tcpDataPorts.Add(dataobj)
                Next


                '-----------------------------------------------------------------------
                ' TCP Receivers
                '-----------------------------------------------------------------------

                EncoderUnit(i).dataPortList.Sort(Function(z, y) z.controlid.CompareTo(y.controlid))
                ' Sorting by controlid happens in place on the unit's own list, so the new order
                ' persists after this call, not just in the JSON.
                For m = 0 To EncoderUnit(i).dataPortList.Count - 1
                    Dim senders = ""
                    ' Builds the "address" text from the senders. Each enabled sender's name is
                    ' appended, followed by ", " unless it is the only sender or sits at the
                    ' list's last index. For example, three enabled senders A, B and C give "A, B,
                    ' C".
                    For n = 0 To EncoderUnit(i).dataPortList(m).senders.Count - 1
                        If EncoderUnit(i).dataPortList(m).senders(n).enabled Then
                            If EncoderUnit(i).dataPortList(m).senders.Count = 1 Then
                                senders = senders & EncoderUnit(i).dataPortList(m).senders(n).name
                            ElseIf n = EncoderUnit(i).dataPortList(m).senders.Count - 1 Then
                                senders = senders & EncoderUnit(i).dataPortList(m).senders(n).name
                            Else
                                senders = senders & EncoderUnit(i).dataPortList(m).senders(n).name & ", "
                            End If
                        End If


                    Next


                    Dim clientObj As New JObject
                    clientObj.Add(New JProperty("id", EncoderUnit(i).dataPortList(m).id))
                    clientObj.Add(New JProperty("controlid", EncoderUnit(i).dataPortList(m).controlid))
                    clientObj.Add(New JProperty("enable", EncoderUnit(i).dataPortList(m).enabled))
                    clientObj.Add(New JProperty("name", EncoderUnit(i).dataPortList(m).name))
                    clientObj.Add(New JProperty("port", EncoderUnit(i).dataPortList(m).port))
                    clientObj.Add(New JProperty("datatype", EncoderUnit(i).dataPortList(m).dataTypeString))
                    clientObj.Add(New JProperty("loggingEnabled", EncoderUnit(i).dataPortList(m).loggingEnabled))

                    ' The joined sender names are sent under the key "address".
                    clientObj.Add(New JProperty("address", senders))

                    tcpClientDataPorts.Add(clientObj)

                Next

                '-----------------------------------------------------------------------
                ' TCP Axia
                '-----------------------------------------------------------------------
                EncoderUnit(i).WSControlPorts.Sort(Function(z, y) z.Port.CompareTo(y.Port))

                ' These four sorts also reorder the unit's lists in place, by port. The lists are
                ' serialized further down, so the JSON shows them ascending by port.
                EncoderUnit(i).WSStatusPorts.Sort(Function(z, y) z.Port.CompareTo(y.Port))

                EncoderUnit(i).ControlPorts.Sort(Function(z, y) z.Port.CompareTo(y.Port))

                EncoderUnit(i).StatusPorts.Sort(Function(z, y) z.Port.CompareTo(y.Port))

                '-----------------------------------------------------------------------
                ' Packagers
                '-----------------------------------------------------------------------

                Dim rtmpSerializerSettings = New JsonSerializerSettings()
                ' The serializer uses the IgnoreGuidsResolver contract resolver.
                rtmpSerializerSettings.ContractResolver = New IgnoreGuidsResolver
                ' The error handler marks every serialization error as handled. A member that
                ' throws is then skipped rather than aborting the whole packager list.
                rtmpSerializerSettings.Error = Function(serializer As Object, err As Newtonsoft.Json.Serialization.ErrorEventArgs)
                                                         err.ErrorContext.Handled = True
                                                         Return Nothing
                                                     End Function

                ' The RTMP packagers are sent as an indented JSON string inside the property, not
                ' as a nested object, so the client must parse it a second time.
                RTMPPackagerString = JsonConvert.SerializeObject(EncoderUnit(i).RTMPPackageManagers, Newtonsoft.Json.Formatting.Indented, rtmpSerializerSettings)


                Dim icecastSerializerSettings = New JsonSerializerSettings()
                icecastSerializerSettings.ContractResolver = New IgnoreGuidsResolver
                icecastSerializerSettings.Error = Function(serializer As Object, err As Newtonsoft.Json.Serialization.ErrorEventArgs)
                                                        err.ErrorContext.Handled = True
                                                        Return Nothing
                                                    End Function

                ' The Icecast packagers are serialized the same way as the RTMP ones, into a
                ' second JSON string.
                IcePackagerString = JsonConvert.SerializeObject(EncoderUnit(i).IcecastPackageManagers, Newtonsoft.Json.Formatting.Indented, icecastSerializerSettings)

                ' The StereoTool settings are serialized only when processing is enabled.
                ' Otherwise StereoToolObj stays Nothing and "StereoTool" is written as null.
                If EncoderUnit(i).ProcessorEnabled Then
                    Dim stereoToolSerializerSettings = New JsonSerializerSettings()
                    stereoToolSerializerSettings.ContractResolver = New IgnoreGuidsResolver
                    stereoToolSerializerSettings.Error = Function(serializer As Object, err As Newtonsoft.Json.Serialization.ErrorEventArgs)
                                                                   err.ErrorContext.Handled = True
                                                                   Return Nothing
                                                               End Function


                    ' As with the packagers, errors are swallowed and the result is a JSON string.
                    StereoToolObj = JsonConvert.SerializeObject(EncoderUnit(i).StereoTool, Newtonsoft.Json.Formatting.Indented, stereoToolSerializerSettings)
                End If
                ' Device lists and port arrays are embedded as real JSON arrays. The fingerprint
                ' list, HLS package manager and Axia/WS port lists are embedded as JSON strings,
                ' each serialized with default settings.
                Dim EncoderUnitObj As New JObject(
                  New JProperty("waveinselected", EncoderUnit(i).AudioInput.InputName),
                  New JProperty("waveoutselected", EncoderUnit(i)._waveoutDeviceString),
                  New JProperty("playerid", EncoderUnit(i).playerid),
                  New JProperty("audiodelay", EncoderUnit(i).AudioDelay),
                  New JProperty("tcpcontrolports", tcpControlPorts),
                  New JProperty("tcpdataports", tcpDataPorts),
                  New JProperty("tcpclientdataports", tcpClientDataPorts),
                  New JProperty("wavein", waveInArray),
                  New JProperty("waveout", waveOutArray),
                  New JProperty("encoderunitname", EncoderUnit(i).EncoderUnitName),
                  New JProperty("asiodrivername", EncoderUnit(i).asioDriverName),
                  New JProperty("guid", EncoderUnit(i).EncoderUnitGuid.ToString),
                  New JProperty("emailGroup", EncoderUnit(i).EmailGroup),
                  New JProperty("StereoTool", StereoToolObj),
                  New JProperty("ProcessingEnabled", EncoderUnit(i).ProcessorEnabled),
                  New JProperty("rtmpPackagers", RTMPPackagerString),
                  New JProperty("icecastPackagers", IcePackagerString),
                  New JProperty("fingerPrintAssets", JsonConvert.SerializeObject(EncoderUnit(i).fingerprintlist)),
                  New JProperty("packageManager", JsonConvert.SerializeObject(EncoderUnit(i).HLSPackageManager)),
                  New JProperty("axiaControlPorts", JsonConvert.SerializeObject(EncoderUnit(i).ControlPorts)),
                  New JProperty("axiaStatusPorts", JsonConvert.SerializeObject(EncoderUnit(i).StatusPorts)),
                  New JProperty("wsControlPorts", JsonConvert.SerializeObject(EncoderUnit(i).WSControlPorts)),
                  New JProperty("wsStatusPorts", JsonConvert.SerializeObject(EncoderUnit(i).WSStatusPorts))
                  )

                ' encoderUnitArray is created fresh for each unit, so it only ever holds this one
                ' object.
                encoderUnitArray.Add(EncoderUnitObj)
                settingsArray.Add(New JObject(New JProperty("EncoderUnit", encoderUnitArray)))


            Next

            ' The ASIO driver list is null when there is no ASIO output object.
            settingsArray.Add(New JObject(New JProperty("asioDrivers", If(service._asioout IsNot Nothing, service._asioout.asioDrivers, Nothing))))
            settingsArray.Add(New JObject(New JProperty("selectedAsioDriver", CleanStream.asioDriver)))

            settingsArray.Add(New JObject(New JProperty("emailGroups", emailGroupsArray)))
            ' Client keys are built from the optional cookie passed in, which may be Nothing.
            settingsArray.Add(New JObject(New JProperty("clientKeys", GetClientKeys(ccextend))))
            settingsArray.Add(New JObject(New JProperty("WSblades", bladesArray)))
            settingsArray.Add(New JObject(New JProperty("emailSettings", emailSettingsArray)))
            settingsArray.Add(New JObject(New JProperty("audioMode", service.waveMode)))
            settingsArray.Add(New JObject(New JProperty("engineonstartdelay", service.startLuaScriptDelay)))
            ' The presets array is sent as a JSON string, not as an array.
            settingsArray.Add(New JObject(New JProperty("presets", JsonConvert.SerializeObject(presetsArray))))
            settingsArray.Add(New JObject(New JProperty("webSocketPort", port)))
            settingsArray.Add(New JObject(New JProperty("webApiLogging", service.http.LoggingEnabled)))
            settingsArray.Add(New JObject(New JProperty("luaScripts", JsonConvert.SerializeObject(service.luaEngine.GetScripts()))))
            ' The Lua data receivers go through Http.GetJSONObjectParseErrors before being added.
            settingsArray.Add(New JObject(New JProperty("luaDataReceivers", Http.GetJSONObjectParseErrors(service.luaEngine.GetReceivers()))))
            settingsArray.Add(New JObject(New JProperty("licence", JsonConvert.SerializeObject(EPLicence.tlli.MyLicense).ToString)))
            settingsArray.Add(New JObject(New JProperty("delayedManifestCount", EPLicence.DelayedManifestCount)))
            ' The three enum lists are sent as JSON strings of member names, for example
            ' ["A","B"], so the client can build selection lists from them.
            settingsArray.Add(New JObject(New JProperty("encodingProfiles", JsonConvert.SerializeObject([Enum].GetNames(GetType(CleanStreamPrototypes.CodecProfile))))))
            settingsArray.Add(New JObject(New JProperty("ControlTypes", JsonConvert.SerializeObject([Enum].GetNames(GetType(AxiaControl.ControlType))))))
            settingsArray.Add(New JObject(New JProperty("StatusTypes", JsonConvert.SerializeObject([Enum].GetNames(GetType(AxiaStatus.Status))))))
            ' This is hand-built JSON text with every value quoted. For port 8080 and useSsl True
            ' it gives {"port":"8080","useSSL":"True"}, because a Boolean's text is "True" or
            ' "False".
            settingsArray.Add(New JObject(New JProperty("WebsocketPort", "{""port"":""" & port & """,""useSSL"":""" & useSsl & """}")))
            ' Syslog settings are hand-built the same way, with port, enabled flag and server all
            ' quoted as strings.
            settingsArray.Add(New JObject(New JProperty("syslog", "{""port"":""" & service.syslogPort & """,""syslogEnabled"":""" & service.syslogEnabled & """,""server"":""" & service.syslogServer & """}")))
            settingsArray.Add(New JObject(New JProperty("fileVersion", System.Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString())))
            settingsArray.Add(New JObject(New JProperty("sortingOptions", service.sortingoptions)))
            settingsArray.Add(New JObject(New JProperty("logPurge", service.keepsLogsForDays)))
            settingsArray.Add(New JObject(New JProperty("defaultEncodingRate", service.defaultEncodingRate)))

            ' Here connectedclients is written without quotes, so it parses as a number, such as
            ' 3.
            settingsArray.Add(New JObject(New JProperty("csControl", "{""port"":""" & service.new_server.port & """, ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":" & service.new_server.ListenerCount & "}")))

            settingsArray.Add(New JObject(New JProperty("cssTheme", cssTheme)))
            settingsArray.Add(New JObject(New JProperty("axiagpio", JsonConvert.SerializeObject(service.AxiaGpioObj))))
            ' .Result blocks this thread until the schedule engine's task finishes. If the task
            ' faults, the exception lands in the Catch below.
            settingsArray.Add(New JObject(New JProperty("EventTriggers", service.ScheduleEngine.GetTriggers().Result)))

            ' When no Ember+ object exists, connectedclients is written as the quoted string "0".
            ' Otherwise it is the current client count as an unquoted number.
            If Not service.emberplus Is Nothing Then
                settingsArray.Add(New JObject(New JProperty("emberplus", "{""enabled"":""" & service.useEmberPlus & """, ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":" & service.emberplus.ClientList.Count & "}")))
            Else
                settingsArray.Add(New JObject(New JProperty("emberplus", "{""enabled"":""" & service.useEmberPlus & """, ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":""0""}")))
            End If

            ' JArray.ToString produces indented JSON.
            Return settingsArray.ToString()

        Catch ex As Exception
            logger.Error(ex.Message)
        End Try
    End Function

End Class
