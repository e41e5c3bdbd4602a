' Holds four groups of EncoderUnit work: checking a proposed audio input reconfiguration before it
' is applied, starting and stopping the TCP data servers and data ports, sending notification
' mail, and reporting processor latency. ValidateReconfigure returns an error message and changes
' no state. The TCP data servers are built on worker threads by BeginTcpDataServer, which lists
' each one in _tcpServerDataList; AddTcpDataPort waits on that list, and the delete and clean-up
' methods stop servers and take them out of it. SendMail picks a mail group, then hands the
' message to SendEmail on its own thread. Option Compare Text makes every = and <> between strings
' in this file case-insensitive.
Option Compare Text
Imports LiteDB
Imports log4net
Imports System.Net
Imports System.Net.Sockets
Imports Newtonsoft.Json
Imports System.Threading
Imports System.Runtime.InteropServices
Imports NAudio
Imports System.Drawing.Design
Imports NAudio.Wave
Imports CleanStreamPrototypes
Imports RTPAudioReceiver
Imports Lanrevan.MulticastReceiver
Imports Lanrevan
Imports System.Guid
Imports ccAudio
Imports ccTimer
Imports System.Net.NetworkInformation
Imports MultiPartHTTPClient
Imports StringIO
Imports Quartz
Imports Quartz.Impl
Imports System.Runtime.Serialization.Formatters
Imports System.Runtime.Serialization.Formatters.Binary
Imports HttpMultipartParser
Imports System.Web
Imports Lanrevan.Utils
Imports Icecast
Imports System.Text.RegularExpressions
Imports RTMP
Imports TwitcastData
Imports MimeKit
Imports MailKit
Imports MailKit.Net.Smtp
Imports ccsSDK
Imports System.Reflection
Imports System.Configuration.Install
Imports StereoToolWrapper
Imports ccsAsio
Imports System.Security.Cryptography.X509Certificates
Imports System.Net.Security
Partial Public Class EncoderUnit
    Implements IAudioDevice

    ''' <summary>
    ''' Validates WaveInput configuration parameters based on the input mode.
    ''' Returns an empty string if valid, or an error message if validation fails.
    ''' </summary>
    ''' <param name="newMode">The proposed WaveInputMode</param>
    ''' <param name="newSettings">The proposed settings dictionary</param>
    ''' <returns>Empty string if valid, error message if invalid</returns>
    Private Function ValidateReconfigure(newMode As AudioInputInterface.WaveInputMode, newSettings As Dictionary(Of String, String)) As String

        ' Validate ChannelMixMode if present
        If newSettings IsNot Nothing AndAlso newSettings.ContainsKey("channelmixmode") AndAlso Not String.IsNullOrEmpty(newSettings("channelmixmode")) Then
            ' Enum.TryParse runs with ignoreCase True, so "monosum" is accepted. The IsDefined
            ' check is still needed because TryParse also accepts a numeric string that names no
            ' member.
            Dim mixMode As ChannelMixMode
            If Not [Enum].TryParse(newSettings("channelmixmode"), True, mixMode) OrElse Not [Enum].IsDefined(GetType(ChannelMixMode), mixMode) Then
                Return "channelmixmode must be one of Stereo, MonoLeft, MonoRight, MonoSum, SwapLR"
            End If
        End If

        ' Any WaveInputMode not listed below skips to the final Return "", so for that mode only
        ' the channelmixmode check applies.
        Select Case newMode
            Case AudioInputInterface.WaveInputMode.RTP
                ' RTP mode: requires valid multicast address
                If newSettings Is Nothing Then
                    Return "RTP configuration missing"
                End If

                ' Only the presence of the keys is checked here. An empty value then fails the
                ' TryParse checks below.
                If Not newSettings.ContainsKey("multicastaddress") Then
                    Return "RTP missing multicastaddress"
                End If

                If Not newSettings.ContainsKey("multicastport") Then
                    Return "RTP missing multicastport"
                End If

                ' Validate multicastaddress format
                Dim addressOk As IPAddress = Nothing
                If Not IPAddress.TryParse(newSettings("multicastaddress"), addressOk) Then
                    Return "RTP multicastaddress is not a valid IP"
                End If

                ' Ensure it's in the multicast range (224.0.0.0 - 239.255.255.255)
                Dim firstOctet As Byte = addressOk.GetAddressBytes()(0)
                If firstOctet < 224 OrElse firstOctet > 239 Then
                    Return "RTP multicastaddress must be in 224.0.0.0 - 239.255.255.255"
                End If

                ' Validate multicastport (should be a port number 1024-65535 for non-privileged)
                Dim portNum As Integer
                ' For example, "5004" passes, "80" fails the range check and "abc" fails TryParse.
                ' All three cases give the same message.
                If Not Integer.TryParse(newSettings("multicastport"), portNum) OrElse portNum < 1024 OrElse portNum > 65535 Then
                    Return "RTP multicastport must be 1024-65535"
                End If

                ' Validate bindaddress if present
                If newSettings.ContainsKey("bindaddress") AndAlso Not String.IsNullOrEmpty(newSettings("bindaddress")) Then
                    Dim bindAddressOk As IPAddress = Nothing
                    ' The bind address is only parsed. It is not checked against the local
                    ' interfaces.
                    If Not IPAddress.TryParse(newSettings("bindaddress"), bindAddressOk) Then
                        Return "RTP bindaddress is not a valid IP"
                    End If
                End If

                ' Successfully validated RTP

            Case AudioInputInterface.WaveInputMode.ASIO
                ' ASIO mode: requires drivername, validate it's loaded
                If newSettings Is Nothing Then
                    Return "ASIO configuration missing"
                End If

                If Not newSettings.ContainsKey("drivername") OrElse String.IsNullOrEmpty(newSettings("drivername")) Then
                    Return "ASIO drivername is required"
                End If

                ' When _asioout or its driver list is Nothing, the driver name is accepted without
                ' a check, and so are the input and output names.
                Dim driverName As String = newSettings("drivername")

                ' Check if driver is loaded in ASIO out instance
                If _asioout IsNot Nothing AndAlso _asioout.asioDrivers IsNot Nothing Then
                    If Not _asioout.asioDrivers.Contains(driverName) Then
                        Return $"ASIO driver '{driverName}' not loaded"
                    End If

                    ' Check if named input channel exists (if specified)
                    If newSettings.ContainsKey("inputname") AndAlso Not String.IsNullOrEmpty(newSettings("inputname")) Then
                        ' The exact match with = ignores case because of Option Compare Text. The
                        ' fallback String.Contains is a case-sensitive substring test, so "In 1"
                        ' finds "Analog In 1" but "in 1" does not.
                        Dim inputName As String = newSettings("inputname")
                        Dim inputList As List(Of WaveOutOptions) = Nothing
                        If _asioout.inputs IsNot Nothing AndAlso _asioout.inputs.ContainsKey(driverName) Then
                            inputList = _asioout.inputs(driverName)
                        End If

                        ' Check if input exists - if list is not populated yet, skip this check (driver might not be fully loaded)
                        If inputList IsNot Nothing AndAlso inputList.Count > 0 Then
                            ' Try exact or partial match
                            Dim inputExists = inputList.Find(Function(x) x.name = inputName)
                            ' The exact match is tried first, so an exact name is preferred over
                            ' the first partial match in list order.
                            If inputExists Is Nothing Then
                                inputExists = inputList.Find(Function(x) x.name.Contains(inputName))
                            End If

                            If inputExists Is Nothing Then
                                Return $"ASIO input channel '{inputName}' not found on driver '{driverName}'"
                            End If
                        End If
                    End If

                    ' Check if named output channel exists (if specified)
                    If newSettings.ContainsKey("outputname") AndAlso Not String.IsNullOrEmpty(newSettings("outputname")) Then
                        ' Follows the same rules as the input check: an exact match ignoring case,
                        ' then a case-sensitive substring match, and the check is skipped while
                        ' the list is missing or empty.
                        Dim outputName As String = newSettings("outputname")
                        Dim outputList As List(Of WaveOutOptions) = Nothing
                        If _asioout.outputs IsNot Nothing AndAlso _asioout.outputs.ContainsKey(driverName) Then
                            outputList = _asioout.outputs(driverName)
                        End If

                        ' Check if output exists - if list is not populated yet, skip this check (driver might not be fully loaded)
                        If outputList IsNot Nothing AndAlso outputList.Count > 0 Then
                            ' Try exact or partial match
                            Dim outputExists = outputList.Find(Function(x) x.name = outputName)
                            If outputExists Is Nothing Then
                                outputExists = outputList.Find(Function(x) x.name.Contains(outputName))
                            End If

                            If outputExists Is Nothing Then
                                Return $"ASIO output channel '{outputName}' not found on driver '{driverName}'"
                            End If
                        End If
                    End If
                End If

                ' Successfully validated ASIO

            Case AudioInputInterface.WaveInputMode.WAVEIN
                ' WAVEIN mode: requires inputdevice that exists on this system
                If newSettings Is Nothing Then
                    Return "WAVEIN configuration missing"
                End If

                ' "inputdevice" takes precedence over "inputname". If "inputdevice" is present but
                ' empty, the empty-device error is returned even when "inputname" holds a value.
                Dim inputDeviceKey As String = If(newSettings.ContainsKey("inputdevice"), "inputdevice", If(newSettings.ContainsKey("inputname"), "inputname", ""))
                If inputDeviceKey = "" Then
                    Return "WAVEIN missing inputdevice"
                End If

                Dim inputDevice As String = newSettings(inputDeviceKey)
                If String.IsNullOrEmpty(inputDevice) Then
                    Return "WAVEIN inputdevice is empty"
                End If

                ' Check that the input device exists on the system
                Dim inputExists As Boolean = False
                Try
                    ' The outer Try catches a failure of DeviceCount itself, and the inner Try
                    ' skips a single device whose capabilities cannot be read. Both names are
                    ' trimmed and compared ignoring case, so " USB Audio " matches "usb audio".
                    For i As Integer = 0 To NAudio.Wave.WaveIn.DeviceCount - 1
                        Try
                            Dim caps As NAudio.Wave.WaveInCapabilities = NAudio.Wave.WaveIn.GetCapabilities(i)
                            If String.Equals((If(caps.ProductName, "")).Trim(), inputDevice.Trim(), StringComparison.OrdinalIgnoreCase) Then
                                inputExists = True
                                Exit For
                            End If
                        Catch
                            ' skip failing device entries
                        End Try
                    Next
                Catch ex As Exception
                    Return $"WAVEIN device enumeration failed: {ex.Message}"
                End Try

                If Not inputExists Then
                    Return $"WAVEIN input device '{inputDevice}' not found"
                End If

                ' Optionally validate outputdevice if present
                If newSettings.ContainsKey("outputdevice") AndAlso Not String.IsNullOrEmpty(newSettings("outputdevice")) Then
                    Dim outputDevice As String = newSettings("outputdevice")
                    Dim outputExists As Boolean = False
                    Try
                        ' Matches output devices the same way the input loop matches input
                        ' devices, against WaveOut product names.
                        For i As Integer = 0 To NAudio.Wave.WaveOut.DeviceCount - 1
                            Try
                                Dim caps As NAudio.Wave.WaveOutCapabilities = NAudio.Wave.WaveOut.GetCapabilities(i)
                                If String.Equals((If(caps.ProductName, "")).Trim(), outputDevice.Trim(), StringComparison.OrdinalIgnoreCase) Then
                                    outputExists = True
                                    Exit For
                                End If
                            Catch
                                ' skip failing device entries
                            End Try
                        Next
                    Catch ex As Exception
                        Return $"WAVEOUT device enumeration failed: {ex.Message}"
                    End Try

                    If Not outputExists Then
                        ' An output device is optional, but a named one must exist.
                        Return $"WAVEIN output device '{outputDevice}' not found"
                    End If
                End If

                ' Successfully validated WAVEIN

            Case AudioInputInterface.WaveInputMode.WASAPI
                ' WASAPI mode: requires inputdevice (or inputdeviceid) that exists on this system
                If newSettings Is Nothing Then
                    Return "WASAPI configuration missing"
                End If

                ' A device id and a name are both accepted, and either one alone is enough. Device
                ' matching is done by MatchWasapiDevice.
                Dim wasapiInputDeviceId As String = If(newSettings.ContainsKey("inputdeviceid"), newSettings("inputdeviceid"), "")
                Dim wasapiInputDevice As String = If(newSettings.ContainsKey("inputdevice"), newSettings("inputdevice"), If(newSettings.ContainsKey("inputname"), newSettings("inputname"), ""))

                If String.IsNullOrEmpty(wasapiInputDeviceId) AndAlso String.IsNullOrEmpty(wasapiInputDevice) Then
                    Return "WASAPI missing inputdevice"
                End If

                ' Check that the input device exists
                Try
                    Dim enumerator As New NAudio.CoreAudioApi.MMDeviceEnumerator()
                    ' Only endpoints in the Active state are listed, so a disabled or unplugged
                    ' device fails validation even if it is installed. Render endpoints are listed
                    ' even when no output device is configured.
                    Dim inputDevices = enumerator.EnumerateAudioEndPoints(NAudio.CoreAudioApi.DataFlow.Capture, NAudio.CoreAudioApi.DeviceState.Active).ToList()
                    Dim outputDevices = enumerator.EnumerateAudioEndPoints(NAudio.CoreAudioApi.DataFlow.Render, NAudio.CoreAudioApi.DeviceState.Active).ToList()

                    If Not MatchWasapiDevice(inputDevices, wasapiInputDeviceId, wasapiInputDevice) Then
                        ' The error names the device by its name when one was given, otherwise by
                        ' its id.
                        Return $"WASAPI input device '{If(String.IsNullOrEmpty(wasapiInputDevice), wasapiInputDeviceId, wasapiInputDevice)}' not found"
                    End If

                    ' Optionally validate outputdevice if present
                    Dim outputDeviceId As String = If(newSettings.ContainsKey("outputdeviceid"), newSettings("outputdeviceid"), "")
                    Dim outputDevice As String = If(newSettings.ContainsKey("outputdevice"), newSettings("outputdevice"), "")

                    ' The output check runs only when an output id or name is set. An empty pair
                    ' means no output device is required.
                    If Not String.IsNullOrEmpty(outputDeviceId) OrElse Not String.IsNullOrEmpty(outputDevice) Then
                        If Not MatchWasapiDevice(outputDevices, outputDeviceId, outputDevice) Then
                            Return $"WASAPI output device '{If(String.IsNullOrEmpty(outputDevice), outputDeviceId, outputDevice)}' not found"
                        End If
                    End If
                Catch ex As Exception
                    Return $"WASAPI device enumeration failed: {ex.Message}"
                End Try

                ' Successfully validated WASAPI

        End Select

        ' An empty string means the settings are valid. Callers should test for "" rather than
        ' Nothing.
        Return ""
    End Function

    Private Sub LoadDataPorts()
        ' Calls connect on every configured data port in list order.
        dataPortList.ForEach(Sub(y) y.connect())
    End Sub
    Public Sub CleanUpDataServer()
        SyncLock tcpControl.AllConnectedClientList
            ' Each loop walks backwards so that RemoveAt does not shift entries that have not been
            ' visited yet.
            For c = tcpControl.AllConnectedClientList.Count - 1 To 0 Step -1
                tcpControl.AllConnectedClientList(c).stop_server()
                tcpControl.AllConnectedClientList.RemoveAt(c)
            Next
        End SyncLock
        ' Each server is flagged to stop before StopListening is called, then removed from the
        ' list.
        For c = _tcpServerDataList.Count - 1 To 0 Step -1
            _tcpServerDataList(c).stop_server = True

            _tcpServerDataList(c).StopListening()
            _tcpServerDataList.RemoveAt(c)
        Next
        SyncLock tcpControlData.AllConnectedClientList
            For c = tcpControlData.AllConnectedClientList.Count - 1 To 0 Step -1
                tcpControlData.AllConnectedClientList(c).stop_server()
                tcpControlData.AllConnectedClientList.RemoveAt(c)
            Next
        End SyncLock
        ' Data ports are closed but stay in dataPortList, so LoadDataPorts can connect them again.
        For i = 0 To dataPortList.Count - 1
            dataPortList(i).close()
        Next
    End Sub
    Public Function GetTcpControlPorts() As List(Of tcpServer)
        ' Removes Nothing entries from the shared all_servers list itself. The result is a new
        ' list sorted by port, so callers can change it without touching all_servers.
        tcpServer.all_servers.RemoveAll(Function(item) item Is Nothing)
        Return tcpServer.all_servers.OrderBy(Function(x) x.port).ToList()
    End Function
    ''' <summary>
    ''' Prunes and sorts the same way as GetTcpControlPorts, but for _tcpServerDataList.
    ''' </summary>
    Public Function GetTcpDataPorts() As List(Of tcpServerData)
        _tcpServerDataList.RemoveAll(Function(item) item Is Nothing)
        Return _tcpServerDataList.OrderBy(Function(x) x.port).ToList()
    End Function
    Public Function GetUdpDataPorts() As List(Of UDPSeverData)

    End Function

    ''' <summary>
    ''' Returns the lowest number from 1 to 100 not used by any unit's _RXPORT, or -1 when all 100
    ''' are taken. For example, _RXPORT values 1, 2 and 4 give 3.
    ''' </summary>
    Public Function GetNextIDUDP(ByVal units As List(Of UDPSeverData)) As Integer
        For i As Integer = 1 To 100
            Dim s As UDPSeverData = units.Find(Function(x) x._RXPORT = i)
            If s Is Nothing Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Uses the same lowest-free search from 1 to 100, matched against each receiver's port.
    ''' </summary>
    Public Function GetNextIDUDP(ByVal units As List(Of tcpDataClientReceive)) As Integer
        For i As Integer = 1 To 100
            Dim s As tcpDataClientReceive = units.Find(Function(x) x.port = i)
            If s Is Nothing Then
                Return i
            End If
        Next
        Return -1
    End Function
    ''' <summary>
    ''' Uses the same lowest-free search from 1 to 100, matched against each channel's id.
    ''' </summary>
    Public Function GetNextIDUDP(ByVal units As List(Of dataChannel)) As Integer
        For i As Integer = 1 To 100
            Dim s As dataChannel = units.Find(Function(x) x.id = i)
            If s Is Nothing Then
                Return i
            End If
        Next
        Return -1
    End Function
    Public Sub LoadTcpDataPorts()

        ' Starts one server thread per configured port, each with a new GUID, and does not wait
        ' for any of them. BeginTCPDataServerThread ends up holding only the last thread started.
        For i = 0 To _tcpDataServerPort.Count - 1
            BeginTCPDataServerThread = New Thread(New ParameterizedThreadStart(AddressOf BeginTcpDataServer))
            BeginTCPDataServerThread.Start(New Object() {_tcpDataServerPort(i), Guid.NewGuid.ToString})
        Next

    End Sub
    ''' <summary>
    ''' The Boolean result is returned boxed as Object. A port already in the list gives False at
    ''' once and starts no thread.
    ''' </summary>
    Public Function AddTcpDataPort(Port As Integer, Optional guid As String = Nothing) As Object
        ' A server is added to _tcpServerDataList only by BeginTcpDataServer, after its Listen
        ' succeeds on the new thread; True is returned once it is listed, False when it could not listen.
        Dim existing = _tcpServerDataList.Find(Function(x) x.port = Port)
        If existing Is Nothing Then
            Dim serverThread = New Thread(New ParameterizedThreadStart(AddressOf BeginTcpDataServer))
            BeginTCPDataServerThread = serverThread
            BeginTCPDataServerThread.Start(New Object() {Port, guid})
            ' Waits at most 5000 ms. The wait ends early when the server is listed, or when the
            ' thread has ended because Listen failed. After a timeout, the result is whatever the
            ' list shows at that moment.
            SpinWait.SpinUntil(Function() Not serverThread.IsAlive OrElse _tcpServerDataList.Exists(Function(x) x.port = Port), 5000)
            Return _tcpServerDataList.Exists(Function(x) x.port = Port)
        Else
            Return False
        End If
    End Function
    Public Function DeleteTcpControlPort(port As Integer) As Boolean
        ' Only the first server on the port is stopped. It stays in tcpServer.all_servers, because
        ' GetTcpControlPorts prunes only Nothing entries.
        Dim server = tcpServer.all_servers.Find(Function(x) x.port = port)

        If server IsNot Nothing Then
            server.stop_server = True

            server.StopListening()
            Return True
        End If
        Return False
    End Function
    Public Function DeleteTcpDataPort(port As Integer) As Boolean

        ' Only the first server on the port is stopped and removed.
        For i As Integer = _tcpServerDataList.Count - 1 To 0 Step -1
            ' The scan runs from the end, so if several entries share the port, the one listed
            ' last is stopped and removed, and True is returned at once.
            If _tcpServerDataList(i).port = port Then
                _tcpServerDataList(i).stop_server = True

                _tcpServerDataList(i).StopListening()
                _tcpServerDataList.RemoveAt(i)
                Return True
            End If
        Next
        Return False
    End Function

    Private Sub FailedTcpControlPort(port As Integer)

    End Sub

    Public Sub BeginTcpDataServer(ByVal args As Object())
        ' args(0) is the port and args(1) the GUID, in the order LoadTcpDataPorts and
        ' AddTcpDataPort pack them. _tcpServerData is set to the newest server even when its
        ' Listen fails.
        Dim server As New tcpServerData(args(0), Me, args(1))
        _tcpServerData = server
        ' Settings are saved, then the server is listed (AddTcpDataPort waits for that), only after
        ' Listen succeeds and before ListenStart. A port that fails to bind is never saved.
        If server.Listen Then
            RaiseEvent SaveSettings()
            SyncLock _tcpServerDataList
                _tcpServerDataList.Add(server)
            End SyncLock
            server.ListenStart()
        End If
    End Sub

    Public Sub BeginTcpClientDataServer(ByVal args As Object())
        ' Expects args(0) to be a tcpDataClientReceive. ListenStart then runs on the calling
        ' thread.
        Dim client = TryCast(args(0), tcpDataClientReceive)

        client.ListenStart()
    End Sub
    Public Sub CleanUpTcpServers()
        Try
            ' Walks backwards so that RemoveAt is safe. Nothing entries are removed without being
            ' stopped.
            For i = _tcpServerDataList.Count - 1 To 0 Step -1
                If _tcpServerDataList(i) IsNot Nothing Then

                    _tcpServerDataList(i).stop_server = True
                    _tcpServerDataList(i).StopListening()
                    _tcpServerDataList.RemoveAt(i)
                Else
                    _tcpServerDataList.RemoveAt(i)

                End If


            Next
            ' A single Try covers both loops, so an exception stops the remaining clean-up and
            ' only "Failed" is written to the console.
            For i = 0 To dataPortList.Count - 1
                dataPortList(i).close()

            Next
        Catch ex As Exception
            Console.WriteLine("Failed")
        End Try

    End Sub
    Public Sub SendMail(ByVal subject As String, Optional msgbody As String = "")

        ' Sending is skipped without any message when no mail settings are loaded.
        If EmailServerSettings Is Nothing Then
            Exit Sub
        End If
        Dim mailGroup As EmailGroup
        ' The mail group is chosen by matching its _guid against this unit's EmailGroup value. If
        ' no group matches, nothing is sent.
        mailGroup = EmailServerSettings.emailGroups.Find(Function(x) x._guid = EmailGroup)
        If mailGroup IsNot Nothing Then
            Dim message As EmailMessage = New EmailMessage(EmailServerSettings.Server.server, EmailServerSettings.Server.port, mailGroup.address, EmailServerSettings.Server.mailfrom, msgbody, subject)
            ' The send runs on a new thread so that the caller does not block on SMTP. mailSend
            ' keeps only the most recent thread.
            mailSend = New Thread(New ParameterizedThreadStart(AddressOf SendEmailThread))
            mailSend.Start(message)
        End If

    End Sub
    Public Sub SendEmailThread(ByVal msg As Object)
        ' The Object argument is passed on as the EmailMessage built in SendMail.
        ' EmailServerSettings.Server is read again here when the thread runs, not when SendMail is
        ' called. Log lines are tagged "Player_" followed by playerid.
        SendEmail(msg, EmailServerSettings.Server, logger, "Player_" & playerid)
    End Sub

    ''' <summary>
    ''' Sends one message: connects to the host and port of msg.server and logs in with the
    ''' configured user and password when auth is on. A failure, an unreachable server too, is
    ''' logged and ends only this send. Lua's Email sends this way too.
    ''' </summary>
    Public Shared Sub SendEmail(ByVal msg As EmailMessage, ByVal server As EmailServer, ByVal logger As log4net.ILog, ByVal source As String)
        Dim client = New SmtpClient()
        Try
            ' The callback accepts the server certificate only when the SSL policy reports no
            ' errors at all.
            client.ServerCertificateValidationCallback = New System.Net.Security.RemoteCertificateValidationCallback(Function(se, cert, chain, sslerror) sslerror = SslPolicyErrors.None)

            client.Connect(msg.server)
            If server.auth Then client.Authenticate(server.user, server.pass)
            client.Send(msg.msg)
            ' Disconnect(True) ends the SMTP session cleanly before the client is disposed.
            client.Disconnect(True)


        Catch ex As Exception
            logger.Error(source & " SendMail to " & msg.server.ToString & " failed: " & ex.Message)

        End Try

        ' The client is disposed after the Try block, so it is released whether the send succeeded
        ' or failed.
        client.Dispose()

    End Sub
    Public Function GetProcessorLatency() As Integer Implements IAudioDevice.GetProcessorLatency
        ' Asks StereoTool for its latency at a rate of 48000. Without StereoTool, no processing
        ' latency is reported and 0 is returned.
        If StereoTool IsNot Nothing Then Return StereoTool.stereotool.GetLatency(48000, False)
        Return 0

    End Function

End Class
