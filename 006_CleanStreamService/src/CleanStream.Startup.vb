Option Compare Text

Imports System.Threading
Imports System.IO
Imports System.Xml
Imports System.ServiceProcess
Imports System.Threading.Tasks
Imports log4net
Imports NAudio.Wave
Imports Newtonsoft.Json.Linq
Imports Quartz
Imports Quartz.Impl
Imports Quartz.Impl.Matchers
Imports CleanStreamPrototypes
Imports HLS
Imports EmberLib
Imports CleanStreamService.EncoderUnit

Partial Public Class CleanStream
	Inherits ServiceBase

	Public TCPControlPort As Integer
	Public sortingoptions As Sorting = Sorting.NAME_ASC
	Public startLuaScriptDelay As Integer
	Public mailsendaudio As Boolean
	Public keepsLogsForDays As Integer
	Public Shared asioDriver As String = ""
	Public defaultEncodingRate As Integer = 128
	Public WebPort As Integer
	Public HLSWebPort As Integer
	Public useEmberPlus As Boolean
	Public useSSL As Boolean
	Public syslogEnabled As Boolean
	Public syslogServer As String = "127.0.0.1"
	Public syslogPort As Integer = 514
	Public wheatstoneblades As New Dictionary(Of WSServerGroup, Object)
	Public mailGroups As List(Of EmailGroup)
	Public fingerprint As New List(Of FingerPrintAsset)
	Public ScheduleEngine As ScheduleEngineHost

	' The Ember+ provider listens on the protocol's usual port.
	Public Shared EmberPlusPort As Integer = 9000
	' LWRP, the Livewire routing protocol of the Axia node, answers on TCP port 93.
	Public Const LwrpPort As Integer = 93
	' A Wheatstone blade takes SLIO commands on its automation control port; a blade's address
	' in the settings may name another port as host:port.
	Public Const WheatstonePort As Integer = 55776

	Private components As System.ComponentModel.IContainer

	Public Sub New()
		MyBase.New()
		InitializeComponent()
	End Sub

	''' <summary>
	''' mono-service (and the Windows service manager) call Main, and ServiceBase.Run hands the
	''' service to them.
	''' </summary>
	<MTAThread()>
	Public Shared Sub Main()
		Dim ServicesToRun() As ServiceBase
		ServicesToRun = New ServiceBase() {New CleanStream()}
		ServiceBase.Run(ServicesToRun)
	End Sub

	<System.Diagnostics.DebuggerStepThrough()>
	Private Sub InitializeComponent()
		components = New System.ComponentModel.Container()
		' The name ProjectInstaller installs the service under.
		Me.ServiceName = "CleanStreamService"
		Me.CanStop = True
		Me.CanShutdown = True
	End Sub

	Protected Overrides Sub OnStart(ByVal args() As String)
		Dim basedir As String = AppDomain.CurrentDomain.BaseDirectory
		Directory.CreateDirectory(Path.Combine(basedir, "logs"))
		Directory.CreateDirectory(Path.Combine(basedir, "logs", "axia"))
		Directory.CreateDirectory(Path.Combine(basedir, "www"))
		Directory.CreateDirectory(Path.Combine(basedir, "presets"))
		Directory.CreateDirectory(Path.Combine(basedir, "fpfiles"))

		Dim xmlDoc As New XmlDocument()
		xmlDoc.Load(My.Application.Info.DirectoryPath & "\Settings.xml")
		Dim glob As XmlNode = xmlDoc.SelectSingleNode("/configuration/globalSettings")

		syslogEnabled = ReadBoolean(glob, "syslogEnabled", False)
		syslogServer = ReadString(glob, "syslogRemoteAddress", "127.0.0.1")
		syslogPort = ReadInteger(glob, "syslogRemotePort", 514)

		' log4net drops every event until its repository counts as configured.
		CType(LogManager.GetRepository(), log4net.Repository.Hierarchy.Hierarchy).Configured = True
		' A restart runs OnStart again on the same loggers, so their appenders are replaced, not
		' added twice.
		logger = LogManager.GetLogger("CleanStreamAppender")
		axialogger = LogManager.GetLogger("AxiaAppender")
		CType(logger.Logger, log4net.Repository.Hierarchy.Logger).RemoveAllAppenders()
		CType(axialogger.Logger, log4net.Repository.Hierarchy.Logger).RemoveAllAppenders()
		Logger4net.SetLevel("CleanStreamAppender", "INFO")
		Logger4net.SetLevel("AxiaAppender", "INFO")
		Logger4net.AddAppender2(logger, Logger4net.CreateFileAppender("CleanStreamFileAppender", basedir & "\logs\cleanstream.log"))
		Logger4net.AddAppender2(axialogger, Logger4net.CreateFileAppender("AxiaFileAppender", basedir & "\logs\axia\axia.log"))
		If syslogEnabled Then
			Dim udpappender = Logger4net.CreateUDPAppender("CleanStreamSyslogAppender", syslogServer, syslogPort)
			If udpappender IsNot Nothing Then
				Logger4net.AddAppender2(logger, udpappender)
				Logger4net.AddAppender2(axialogger, udpappender)
			Else
				logger.Error("Syslog server " & syslogServer & " could not be resolved")
			End If
		End If
		logger.Info("CleanStream starting")
		HLSPackager.Logger = logger
		HLSEncoder.Logger = logger
		Global.LuaEngine.Engine.Logger = logger

		Try
			ReadGlobalSettings(xmlDoc, glob)
			LoadFingerPrintAssets(glob)
		Catch ex As Exception
			logger.Error("Settings.xml: " & ex.Message)
			Throw
		End Try

		' The one database file: LuaEngine opens cleanstreamserver.db by itself for each call, so
		' the service holds it in shared mode and the file is free between operations.
		If db Is Nothing Then
			db = New LiteDB.LiteDatabase("Filename=" & Path.Combine(basedir, "cleanstreamserver.db") & ";Connection=shared")
		End If

		' The licence comes from the licensing library; nothing here raises what it grants.
		EPLicence = New Licence With {.tlli = New TreeksLicensingLibrary2.EasyIntegration.TLLInterface()}
		Try
			EPLicence.isValid = EPLicence.tlli.CheckLicense()
			If EPLicence.isValid Then
				EPLicence.PlayerCount = EPLicence.tlli.GetFeatureCount("PlayerCount")
				EPLicence.ProcessorCount = EPLicence.tlli.GetFeatureCount("ProcessorCount")
			End If
		Catch ex As Exception
			EPLicence.isValid = False
			logger.Error("Licence check failed: " & ex.Message)
		End Try
		If Not EPLicence.isValid Then
			EPLicence.PlayerCount = 0
			EPLicence.ProcessorCount = 0
			logger.Warn("No valid licence: no encoder unit will be loaded or added")
		End If
		EPLicence.loginpassword = ReadString(glob, "password", "")

		EncoderUnits = New EncoderList(Of EncoderUnit)
		LameList = New List(Of PlayerLameClass)
		AsioClear = New Queue(Of AsioClearObject)
		gpilist = New Dictionary(Of Integer, String)
		gpolist = New Dictionary(Of Integer, String)

		If waveMode = WaveOutputMode.ASIO Then
			Try
				_asioout = New ccAsioOut(EncoderUnits, AsioClear, logger, asioDriver)
			Catch ex As Exception
				_asioout = Nothing
				logger.Error("ASIO could not be loaded: " & ex.Message)
			End Try
		Else
			_asioout = Nothing
		End If

		luaEngine = New LuaEngine.Engine()
		AddHandler luaEngine.EmailEvent, AddressOf LuaEmail
		AddHandler luaEngine.DataReceivedLogEvent, AddressOf LuaDataReceivedLog
		' The engine's persistent variables share the service's database file, so both open it in shared mode.
		luaEngine.databaseFilePath = "Filename=" & Path.Combine(basedir, "cleanstreamserver.db") & ";Connection=shared"
		AddHandler luaEngine.LuaDebugMessage, Sub(sender As Object, message As Object)
												  If http IsNot Nothing Then
													  http.BroadcastDebugMessage(CStr(message))
												  End If
											  End Sub

		LoadWheatstoneBlades(glob)

		' The web server, wrapped for the Lua engine.
		Dim cssTheme As Http.bootstrapTheme = CType(ReadInteger(glob, "webTheme", 0), Http.bootstrapTheme)
		Dim webApiLogging As Boolean = ReadBoolean(glob, "webApiLogging", False)
		Dim httpError As Exception = Nothing
		HTTPThread = New Thread(Sub()
									Try
										Dim cert As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing
										If useSSL Then
											cert = TryLoadCert()
											If cert Is Nothing Then logger.Error("SSL certificate " & sslCertPath & " could not be loaded; serving plain HTTP")
										End If
										http = New HTTPLuaEngine(EncoderUnits, logger, WebPort, LameList, mailsettings, Me, AxiaGpioObj, useSSL, db, EPLicence, cssTheme, cert) With {.LoggingEnabled = webApiLogging}
									Catch ex As Exception
										httpError = ex
									End Try
								End Sub)
		HTTPThread.Start()
		HTTPThread.Join()
		If httpError IsNot Nothing Then
			logger.Error("Web server could not start on port " & WebPort & ": " & httpError.Message)
			Throw httpError
		End If
		AddHandler http.SaveSettings, AddressOf SaveSettings
		AddHandler http.AddNewPlayer, AddressOf AddNewPlayer
		AddHandler http.DeletePlayer, AddressOf DeletePlayer
		' The web server, not written to Settings.xml, takes Id 1 before the saved receivers come back,
		' so scripts bound to it keep it across starts.
		luaEngine.AddReceiver(http)
		LoadDataReceivers(glob)
		LoadLuaScripts()
		logger.Info("Web server listening on port " & WebPort)

		' The HLS web server.
		httpHLS = New HttpHLS(HLSWebPort, Path.Combine(basedir, "hls"), logger, EncoderUnits)
		HTTPHLSThread = New Thread(AddressOf httpHLS.Start)
		HTTPHLSThread.IsBackground = True
		HTTPHLSThread.Start()

		' The TCP control server.
		new_server = New tcpServer(TCPControlPort, EncoderUnits, luaEngine) With {.EPLicence = EPLicence}
		AddHandler new_server.WebsocketSend, Sub(str As String)
												 If http IsNot Nothing Then
													 http.BroadcastMessage(str)
												 End If
											 End Sub
		AddHandler new_server.RaiseFailure, Sub(port As Integer)
												' OnStop aborts the listening thread, which ends Listen this way too.
												If (Thread.CurrentThread.ThreadState And ThreadState.AbortRequested) = 0 Then
													logger.Error("TCP control server failed on port " & port)
												End If
											End Sub
		Dim controlserver As tcpServer = new_server
		AddHandler new_server.RestartService, Sub()
												  ' Listen ended by itself (not by OnStop's abort, nor by a stop_server setting).
												  If Not controlserver.stop_server AndAlso (Thread.CurrentThread.ThreadState And ThreadState.AbortRequested) = 0 Then
													  logger.Warn("TCP control server on port " & controlserver.port & " ended: restarting the service")
													  Restart()
												  End If
											  End Sub
		TcpControlThread = New Thread(AddressOf new_server.Listen)
		TcpControlThread.IsBackground = True
		TcpControlThread.Start()
		logger.Info("TCP control server listening on port " & TCPControlPort)

		If useEmberPlus Then
			Try
				emberplus = New GlowListener(EmberPlusPort)
				logger.Info("Ember+ provider listening on port " & EmberPlusPort)
			Catch ex As Exception
				emberplus = Nothing
				logger.Error("Ember+ provider could not start: " & ex.Message)
			End Try
		Else
			emberplus = Nothing
		End If

		' The scheduler, with the trigger listener and the log purge.
		If ScheduleEngine IsNot Nothing Then
			ScheduleEngine.Shutdown()
		End If
		ScheduleEngine = New ScheduleEngineHost(logger)
		ScheduleEngine.Start(Path.Combine(basedir, "logs"), keepsLogsForDays)
		StartDelayedManifestTimer()

		' The encoder units load on their own thread, as ReloadAllPlayersThreadSafe loads them.
		EncoderUnitThread = New Thread(AddressOf LoadSettings)
		EncoderUnitThread.SetApartmentState(ApartmentState.STA)
		EncoderUnitThread.IsBackground = True
		EncoderUnitThread.Start(New ReloadSettings() With {.EncoderUnits = EncoderUnits, .reload = False})
		logger.Info("CleanStream started")
	End Sub

	''' <summary>
	''' Reads the global settings into the fields that SaveSettings writes back. Where a node is
	''' missing, the value SaveSettings seeds it with is used.
	''' </summary>
	Private Sub ReadGlobalSettings(ByVal xmlDoc As XmlDocument, ByVal glob As XmlNode)
		TCPControlPort = ReadInteger(glob, "tcpControl", 0)
		Dim sorting As String = ReadString(glob, "sortingMode", "0")
		If IsNumeric(sorting) Then
			sortingoptions = CType(CInt(sorting), Sorting)
		Else
			sortingoptions = CType([Enum].Parse(GetType(Sorting), sorting, True), Sorting)
		End If
		startLuaScriptDelay = ReadInteger(glob, "luaEngineStartUpDelay", 0)
		Dim mode As String = ReadString(glob, "waveMode", "RTP")
		waveMode = CType([Enum].Parse(GetType(WaveOutputMode), mode, True), WaveOutputMode)
		mailsendaudio = ReadBoolean(glob, "mailSendAudio", False)
		keepsLogsForDays = ReadInteger(glob, "keepsLogsForDays", 0)
		asioDriver = ReadString(glob, "asioDriver", "")
		defaultEncodingRate = ReadInteger(glob, "defaultEncodingRate", 128)
		WebPort = ReadInteger(glob, "webPort", 0)
		HLSWebPort = ReadInteger(glob, "HLSwebPort", 0)
		useEmberPlus = ReadBoolean(glob, "useEmberPlus", False)
		AxiaGpioObj = New AxiaGPIO With {.useAxia = ReadBoolean(glob, "useAxia", False)}
		useSSL = ReadBoolean(glob, "useSSL", False)
		sslCertPath = ReadString(glob, "sslCertPath", "")
		sslCertPass = ReadString(glob, "sslCertPass", "")

		mailsettings = New EmailSettings()
		mailsettings.Server.server = ReadString(glob, "mailServer", "")
		mailsettings.Server.port = ReadInteger(glob, "mailPort", 25)
		mailsettings.Server.auth = ReadBoolean(glob, "mailAuth", False)
		mailsettings.Server.user = ReadString(glob, "mailUser", "")
		mailsettings.Server.pass = ReadString(glob, "mailPass", "")
		mailsettings.Server.mailfrom = ReadString(glob, "mailFrom", "")
		mailsettings.Server.sendAudio = mailsendaudio
		mailGroups = mailsettings.emailGroups
		For Each groupnode As XmlNode In xmlDoc.SelectNodes("configuration/globalSettings/mailGroups/mailGroup")
			Dim group As New EmailGroup With {.groupname = ReadString(groupnode, "name", ""), ._guid = ReadString(groupnode, "guid", ""), .address = New List(Of String)}
			If group._guid = "" Then group._guid = Guid.NewGuid.ToString
			For Each addressnode As XmlNode In groupnode.SelectNodes("addresss/address")
				group.address.Add(addressnode.InnerText)
			Next
			mailGroups.Add(group)
		Next
	End Sub

	''' <summary>
	''' The Lua data receivers of globalSettings (UDP, TCP server and client, Axia, timers, file
	''' watchers, Zetta), each added to the Lua engine with its saved id and connected. The first
	''' Axia receiver is the node that Axia GPIO talks to.
	''' </summary>
	Private Sub LoadDataReceivers(ByVal glob As XmlNode)
		Axia = Nothing
		Dim receivers As New List(Of Global.LuaEngine.IDataChannelReceive)
		For Each node As XmlNode In glob.SelectNodes("UDPReceivers/UDPReceiver")
			receivers.Add(New Global.LuaEngine.UdpRxDataChannel(ReadInteger(node, "Port", 0)) With {.Name = ReadString(node, "Name", "UDP"), .Id = ReadInteger(node, "Id", -1), .Enabled = ReadBoolean(node, "Enabled", True), .LoggingEnabled = ReadBoolean(node, "LoggingEnabled", False)})
		Next
		For Each node As XmlNode In glob.SelectNodes("TCPReceivers/TCPReceiver")
			receivers.Add(New Global.LuaEngine.TcpRxServerDataChannel(ReadInteger(node, "Port", 0)) With {.Name = ReadString(node, "Name", "TCP Server"), .Id = ReadInteger(node, "Id", -1), .Enabled = ReadBoolean(node, "Enabled", True), .LoggingEnabled = ReadBoolean(node, "LoggingEnabled", False)})
		Next
		For Each node As XmlNode In glob.SelectNodes("TCPClientReceivers/TCPClientReceiver")
			' SaveSettings writes CR and tab as \r and \t.
			receivers.Add(New Global.LuaEngine.TcpRxClientDataChannel(ReadString(node, "Address", ""), ReadInteger(node, "Port", 0)) With {
				.Name = ReadString(node, "Name", "TCP Client"), .Id = ReadInteger(node, "Id", -1), .Enabled = ReadBoolean(node, "Enabled", True), .LoggingEnabled = ReadBoolean(node, "LoggingEnabled", False),
				.InitMsg = ReadString(node, "InitMsg", "").Replace("\r", vbCr).Replace("\n", vbLf).Replace("\t", vbTab),
				.KeepAliveEnabled = ReadBoolean(node, "KeepAliveEnabled", False),
				.KeepAliveMsg = ReadString(node, "KeepAliveMsg", "").Replace("\r", vbCr).Replace("\n", vbLf).Replace("\t", vbTab),
				.KeepAliveInterval = ReadInteger(node, "KeepAliveInterval", 30000)})
		Next
		For Each node As XmlNode In glob.SelectNodes("AxiaReceivers/AxiaReceiver")
			Dim axiarx As New Global.LuaEngine.AxiaRxDataChannel(ReadString(node, "IpAddress", ""), ReadInteger(node, "Port", LwrpPort)) With {.Name = ReadString(node, "Name", "Axia"), .Id = ReadInteger(node, "Id", -1), .LoggingEnabled = ReadBoolean(node, "LoggingEnabled", False)}
			If Axia Is Nothing Then Axia = axiarx
			receivers.Add(axiarx)
		Next
		For Each node As XmlNode In glob.SelectNodes("EventTimers/EventTimer")
			Dim time As TimeSpan = TimeSpan.FromMinutes(1)
			TimeSpan.TryParse(ReadString(node, "Time", ""), time)
			receivers.Add(New Global.LuaEngine.LuaTimer(ReadString(node, "Name", "Timer"), time) With {.Id = ReadInteger(node, "Id", -1), .Enabled = ReadBoolean(node, "Enabled", True), .LoggingEnabled = ReadBoolean(node, "LoggingEnabled", False)})
		Next
		For Each node As XmlNode In glob.SelectNodes("Watchers/Watcher")
			receivers.Add(New Global.LuaEngine.FileWatcherDataChannel(ReadString(node, "Path", ""), ReadString(node, "Filter", "*.*")) With {.Name = ReadString(node, "Name", "File Watcher"), .Id = ReadInteger(node, "Id", -1), .isEnabled = ReadBoolean(node, "Enabled", True), .LoggingEnabled = ReadBoolean(node, "LoggingEnabled", False)})
		Next
		For Each node As XmlNode In glob.SelectNodes("ZettaReceivers/ZettaReceiver")
			Dim zetta As New Global.LuaEngine.ZettaClientDataChannel(ReadString(node, "Address", ""), ReadInteger(node, "Port", 0), ReadString(node, "Username", ""), ReadString(node, "Password", "")) With {
				.Name = ReadString(node, "Name", "Zetta"), .Id = ReadInteger(node, "Id", -1), .Enabled = ReadBoolean(node, "Enabled", True), .LoggingEnabled = ReadBoolean(node, "LoggingEnabled", False),
				.AlertingEnabled = ReadBoolean(node, "AlertingEnabled", False), .ignoreQueueChanges = ReadBoolean(node, "IgnoreQueueChanges", False)}
			For Each sitenode As XmlNode In node.SelectNodes("ZettaSites/ZettaSite")
				zetta.myzettasites.Add(New Global.LuaEngine.ZettaSite With {.Id = ReadInteger(sitenode, "Id", 0), .Name = ReadString(sitenode, "Name", "")})
			Next
			receivers.Add(zetta)
		Next
		For Each rx As Global.LuaEngine.IDataChannelReceive In receivers
			Try
				luaEngine.AddReceiver(rx)
				rx.Connect()
			Catch ex As Exception
				logger.Error("Data receiver " & rx.Name & " (" & rx.Type & "): " & ex.Message)
			End Try
		Next
	End Sub

	''' <summary>
	''' The blades SaveSettings writes (address, guid, name), each with its connection; a lost
	''' connection is made again after 5 s while the blade is still listed.
	''' </summary>
	Private Sub LoadWheatstoneBlades(ByVal glob As XmlNode)
		wheatstoneblades = New Dictionary(Of WSServerGroup, Object)
		For Each node As XmlNode In glob.SelectNodes("wheatstoneBlade/blade")
			Dim address As String = ReadString(node, "address", "")
			Dim port As Integer = WheatstonePort
			If address.Contains(":") AndAlso Integer.TryParse(address.Substring(address.LastIndexOf(":") + 1), port) Then
				address = address.Substring(0, address.LastIndexOf(":"))
			Else
				port = WheatstonePort
			End If
			Dim blade As New WSServerGroup("", ReadString(node, "guid", ""), ReadString(node, "name", ""))
			Dim connection As New TCPConnection(address, port)
			Dim reconnect = Sub(sender As TCPConnection)
								Execute(Sub()
											If wheatstoneblades.ContainsValue(sender) Then sender.Connect()
										End Sub, 5000)
							End Sub
			AddHandler connection.Connected, Sub(sender As TCPConnection) logger.Info("Wheatstone blade " & blade.name & " connected to " & sender.address & ":" & sender.port)
			AddHandler connection.Disconnected, Sub(sender As TCPConnection)
													logger.Info("Wheatstone blade " & blade.name & " disconnected")
													reconnect(sender)
												End Sub
			AddHandler connection.SockError, Sub(message As String, sender As TCPConnection)
												 logger.Error("Wheatstone blade " & blade.name & " - " & message)
												 reconnect(sender)
											 End Sub
			AddHandler connection.DataReceived, Sub(sender As TCPConnection, data As String, count As Long)
													logger.Debug("Wheatstone Receive " & blade.name & " - " & data)
													WheatstoneDataReceived(blade, sender, data)
												End Sub
			wheatstoneblades.Add(blade, connection)
			connection.Connect()
		Next
	End Sub

	''' <summary>
	''' A blade's SLIO lines, &lt;SLIO:port|LVL:n&gt; as UpdateWS sends them, drive the units' Wheatstone
	''' control ports of that port whose Server is the blade (by name, guid or address): a static
	''' control follows the level, a pulse control fires on level 1.
	''' </summary>
	Private Sub WheatstoneDataReceived(ByVal blade As WSServerGroup, ByVal sender As TCPConnection, ByVal data As String)
		For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(data, "<SLIO:(\d+)\|LVL:(\d+)>")
			Dim port As Integer = CInt(m.Groups(1).Value)
			Dim level As Boolean = m.Groups(2).Value = "1"
			For i As Integer = 0 To EncoderUnits.Count - 1
				For Each ctrl As WSControl In EncoderUnits(i).WSControlPorts.FindAll(Function(x) x.Port = port AndAlso IsBlade(blade, sender, x.Server))
					If ctrl.Control >= AxiaControl.ControlType.static1 AndAlso ctrl.Control <= AxiaControl.ControlType.static10 Then
						EncoderUnits(i).setWSStaticGPIO(ctrl, level)
					ElseIf ctrl.Control >= AxiaControl.ControlType.pulse1 AndAlso ctrl.Control <= AxiaControl.ControlType.pulse10 AndAlso level Then
						EncoderUnits(i).setPulseWS(ctrl)
					End If
				Next
			Next
		Next
	End Sub

	''' <summary>
	''' A unit's Wheatstone port names its blade by name, guid or address.
	''' </summary>
	Private Shared Function IsBlade(ByVal blade As WSServerGroup, ByVal connection As TCPConnection, ByVal server As String) As Boolean
		Return blade.name = server OrElse blade._guid = server OrElse connection.address = server
	End Function

	''' <summary>
	''' OnStop ends the blades' connections; OnStart loads them again.
	''' </summary>
	Public Sub StopWheatstoneBlades()
		Dim blades = wheatstoneblades
		wheatstoneblades = New Dictionary(Of WSServerGroup, Object)
		For Each blade In blades
			blade.Value.Dispose()
		Next
	End Sub

	Private Shared Function ReadString(ByVal parent As XmlNode, ByVal name As String, ByVal defaultValue As String) As String
		Dim node As XmlNode = If(parent Is Nothing, Nothing, parent.SelectSingleNode(name))
		If node Is Nothing Then Return defaultValue
		Return node.InnerText
	End Function

	Private Shared Function ReadInteger(ByVal parent As XmlNode, ByVal name As String, ByVal defaultValue As Integer) As Integer
		Dim value As String = ReadString(parent, name, "")
		Dim result As Integer
		If Integer.TryParse(value.Trim, result) Then Return result
		Return defaultValue
	End Function

	Private Shared Function ReadDouble(ByVal parent As XmlNode, ByVal name As String, ByVal defaultValue As Double) As Double
		Dim value As String = ReadString(parent, name, "")
		Dim result As Double
		If Double.TryParse(value.Trim, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture, result) Then Return result
		If Double.TryParse(value.Trim, result) Then Return result
		Return defaultValue
	End Function

	Private Shared Function ReadBoolean(ByVal parent As XmlNode, ByVal name As String, ByVal defaultValue As Boolean) As Boolean
		Dim value As String = ReadString(parent, name, "").Trim
		Dim result As Boolean
		If Boolean.TryParse(value, result) Then Return result
		If IsNumeric(value) Then Return CInt(value) <> 0
		Return defaultValue
	End Function

	''' <summary>
	''' Runs on EncoderUnitThread with a ReloadSettings: every EncoderUnit node of Settings.xml
	''' becomes a started unit, as far as the licence allows.
	''' </summary>
	Public Sub LoadSettings(ByVal obj As Object)
		Dim reload As ReloadSettings = TryCast(obj, ReloadSettings)
		Try
			Dim xmlDoc As New XmlDocument()
			xmlDoc.Load(My.Application.Info.DirectoryPath & "\Settings.xml")
			' The licence caps the units that load: nodes past its count are left out.
			Dim allowed As Integer = If(EPLicence Is Nothing, 0, EPLicence.PlayerCount)
			Dim nodes As XmlNodeList = xmlDoc.SelectNodes("configuration/Cleanstream/EncoderUnit[position() <= " & allowed & "]")
			If xmlDoc.SelectNodes("configuration/Cleanstream/EncoderUnit").Count > nodes.Count Then
				logger.Warn("Licence count exceeded: only " & allowed & " encoder unit(s) are loaded")
			End If
			LoadPlayerSettings(nodes, xmlDoc, 0)
			EnforceDelayedManifestLicence()
			If waveMode = WaveOutputMode.ASIO AndAlso _asioout IsNot Nothing Then
				_asioout.LoadEncoderUnits()
			End If
			logger.Info(EncoderUnits.Count & " encoder unit(s) loaded" & If(reload IsNot Nothing AndAlso reload.reload, " (reload)", ""))
			' The start-up script runs once the units are there for it.
			If reload Is Nothing OrElse Not reload.reload Then
				Execute(Sub()
							Try
								luaEngine.RunStartUpScript()
							Catch ex As Exception
								logger.Error("Lua start-up script: " & ex.Message)
							End Try
						End Sub, startLuaScriptDelay * 1000)
			End If
		Catch ex As ThreadAbortException
		Catch ex As Exception
			logger.Error("LoadSettings: " & ex.Message)
		End Try
		' Axia GPIO starts once the units of a start are loaded: the node's CFG GPO answer saves the
		' settings, which hold only the units in memory.
		If AxiaGpioObj.useAxia AndAlso (reload Is Nothing OrElse Not reload.reload) Then
			AxiaGPIOThread = New Thread(AddressOf StartAxiaGPIO)
			AxiaGPIOThread.IsBackground = True
			AxiaGPIOThread.Start()
		End If
	End Sub

	''' <summary>
	''' Each node from startIndex on becomes an encoder unit, wired as AddNewPlayer wires a new
	''' one, with the input, HLS, RTMP and Icecast settings SaveSettings wrote for it, and is
	''' started. LoadSettings hands it only the nodes that the licence allows.
	''' </summary>
	Public Sub LoadPlayerSettings(ByVal nodes As XmlNodeList, ByVal xmlDoc As XmlDocument, ByVal startIndex As Integer)
		For n As Integer = startIndex To nodes.Count - 1
			Dim node As XmlNode = nodes(n)
			Dim playerid As Integer = ReadInteger(node, "Settings/PlayerID", -1)
			If EncoderUnits.Exists(Function(x) x.playerid = playerid) OrElse playerid < 1 Then
				playerid = GetNextID(EncoderUnits)
			End If
			If playerid = -1 Then
				logger.Warn("Licence count exceeded: encoder unit " & ReadString(node, "FriendlyName", "") & " and those after it are not loaded")
				Exit For
			End If
			Try
				Dim eu As EncoderUnit = CreateEncoderUnit(node, playerid)
				SyncLock EncoderUnits
					EncoderUnits.Add(eu)
				End SyncLock
				RegisterUnitWithLua(eu)
				eu.StartLoad()
				' The processor exists only once the unit has started; its saved bypass is set then.
				If eu.ProcessorEnabled AndAlso eu.bypassAudioProcessor AndAlso eu.StereoTool IsNot Nothing Then
					eu.ProcessorBypassed = "True"
				End If
			Catch ex As ThreadAbortException
				Throw
			Catch ex As Exception
				logger.Error("Encoder unit " & ReadString(node, "FriendlyName", "") & " could not be loaded: " & ex.Message)
			End Try
		Next
	End Sub

	Private Function CreateEncoderUnit(ByVal node As XmlNode, ByVal playerid As Integer) As EncoderUnit
		Dim eu As New EncoderUnit(New EncoderUnitSettings(), logger, LameList, playerid, mailsettings) With {.EPLicence = EPLicence}
		eu._asioout = _asioout
		eu.defaultEncodingRate = defaultEncodingRate
		eu.EncoderUnitGuid = Guid.NewGuid
		eu.EncoderUnitName = ReadString(node, "FriendlyName", "EncoderUnit " & playerid)
		eu.asioDriverName = ReadString(node, "asioDriverName", "")

		' The input: the mode, its settings (stored under the lower-case element names) and the
		' matching input object.
		Dim inputnode As XmlNode = node.SelectSingleNode("AudioInput")
		Dim inputmode As String = ReadString(node, "AudioInputMode", ReadString(inputnode, "Type", "RTP"))
		eu.AudioInputMode = CType([Enum].Parse(GetType(AudioInputInterface.WaveInputMode), inputmode, True), AudioInputInterface.WaveInputMode)
		Select Case eu.AudioInputMode
			Case AudioInputInterface.WaveInputMode.ASIO
				eu.WaveOutMode = WaveOutputMode.ASIO
				eu.AudioInput = New AudioInputASIO
			Case AudioInputInterface.WaveInputMode.WAVEIN
				eu.WaveOutMode = WaveOutputMode.WAVEOUT
				eu.AudioInput = New AudioInputWAVEIN
			Case AudioInputInterface.WaveInputMode.WASAPI
				eu.WaveOutMode = WaveOutputMode.WASAPI
				eu.AudioInput = New AudioInputWASAPI
			Case Else
				eu.WaveOutMode = WaveOutputMode.RTP
				eu.AudioInput = New AudioInputRTP()
		End Select
		eu.AudioInputSettings = New Dictionary(Of String, String)
		If inputnode IsNot Nothing Then
			For Each child As XmlNode In inputnode.ChildNodes
				If child.NodeType = XmlNodeType.Element AndAlso child.Name <> "Type" Then
					eu.AudioInputSettings(child.Name.ToLower) = child.InnerText
				End If
			Next
			Dim mixmode As String = ReadString(inputnode, "ChannelMixMode", "")
			If mixmode <> "" Then
				eu.ChannelMixMode = CType([Enum].Parse(GetType(ccsAsio.ChannelMixMode), mixmode, True), ccsAsio.ChannelMixMode)
			End If
		End If
		If eu.AudioInputSettings.ContainsKey("friendlyname") Then eu.AudioInput.FriendlyName = eu.AudioInputSettings("friendlyname")
		Try
			Dim wavein As String = ReadString(node, "WaveinDeviceID", "")
			If wavein <> "" Then eu.WaveInDeviceID = wavein
			Dim waveout As String = ReadString(node, "WaveoutDeviceID", "")
			If waveout <> "" Then eu.WaveOutDeviceID = waveout
		Catch ex As Exception
			logger.Warn("Player_" & playerid & " audio device: " & ex.Message)
		End Try

		Dim settings As XmlNode = node.SelectSingleNode("Settings")
		eu.DelayedManifestLicensed = ReadBoolean(settings, "DelayedManifestLicensed", False)
		eu.AudioDelay = ReadInteger(settings, "AudioDelay", 0)
		eu.MinDb = ReadDouble(settings, "MinDb", -50)
		eu.MaxDb = ReadDouble(settings, "MaxDb", 0)
		Dim emailgroup As String = ReadString(settings, "emailGroup", "")
		If emailgroup <> "" Then eu.EmailGroup = emailgroup
		' The field, not ProcessorEnabled, so that nothing opens before StartLoad.
		eu._processorEnabled = ReadBoolean(settings, "Processing/Enabled", False)
		eu.stereotoolLicence = ReadString(settings, "Processing/Licence", "")
		eu.bypassAudioProcessor = ReadBoolean(settings, "Processing/Bypass", False)

		AttachEncoderUnitHandlers(eu)

		' HLS: the packager with its encoders, outputs and time-shifted manifests.
		Dim hlsnode As XmlNode = node.SelectSingleNode("hlsPackageManager")
		If hlsnode IsNot Nothing AndAlso hlsnode.SelectSingleNode("Name") IsNot Nothing Then
			eu.LoadPackageManager(ReadString(hlsnode, "Name", eu.EncoderUnitName.Replace(" ", "_")), 5, ReadInteger(hlsnode, "MediaSegmentCount", 10))
			eu.HLSPackageManager.MediaSegmentDuration = TimeSpan.FromSeconds(ReadDouble(hlsnode, "MediaSegmentDuration", 5))
			eu.HLSPackageManager.Id = ReadInteger(hlsnode, "Id", 1000 + playerid)
			eu.HLSPackageManager.ArchiveRetention = TimeSpan.FromHours(ReadDouble(hlsnode, "ArchiveRetentionHours", 24))
			Dim silence As String = ReadString(hlsnode, "SilenceAssetFilePath", "")
			If silence <> "" Then
				eu.HLSPackageManager.LoadSilenceAssetFromFile(silence)
				eu.HLSPackageManager.SilenceAssetFilePath = silence
			End If
			For Each encodernode As XmlNode In hlsnode.SelectNodes("Encoders/Encoder")
				Dim profile As CodecProfile = CType([Enum].Parse(GetType(CodecProfile), ReadString(encodernode, "CodecProfile", "LC"), True), CodecProfile)
				eu.AddEncoders(profile, ReadInteger(encodernode, "Bitrate", 64000))
			Next
			For Each outputnode As XmlNode In hlsnode.SelectNodes("Outputs/Output")
				LoadHLSOutput(eu, outputnode)
			Next
			For Each manifestnode As XmlNode In hlsnode.SelectNodes("TimeShiftedManifests/Manifest")
				Dim corrections As New Dictionary(Of String, Double)
				For Each corrnode As XmlNode In manifestnode.SelectNodes("EncoderCorrections/EncoderCorrection")
					corrections(ReadString(corrnode, "Variant", "")) = ReadDouble(corrnode, "Seconds", 0)
				Next
				Dim schedules As New List(Of ManifestOffsetSchedule)
				For Each schednode As XmlNode In manifestnode.SelectNodes("Schedules/Schedule")
					schedules.Add(New ManifestOffsetSchedule With {
						.Month = ReadInteger(schednode, "Month", 0),
						.Week = ReadInteger(schednode, "Week", 0),
						.DayOfWeek = ReadInteger(schednode, "DayOfWeek", 0),
						.Hour = ReadInteger(schednode, "Hour", 0),
						.Minute = ReadInteger(schednode, "Minute", 0),
						.OffsetSeconds = ReadInteger(schednode, "OffsetSeconds", 0)})
				Next
				' The last applied schedule is given back as it was saved, so a restart does not
				' apply a schedule window a second time.
				Dim lastApplied As String = If(schedules.Count > 0, ReadString(manifestnode, "LastAppliedSchedule", ""), Nothing)
				eu.HLSPackageManager.AddTimeShiftedManifest(ReadString(manifestnode, "Name", ""),
															TimeSpan.FromSeconds(ReadDouble(manifestnode, "OffsetSeconds", 0)),
															ReadInteger(manifestnode, "WindowSize", -1),
															TimeSpan.FromSeconds(ReadDouble(manifestnode, "OffsetCorrectionSeconds", 0)),
															corrections, schedules, lastApplied,
															ReadString(manifestnode, "ScheduleTimeZoneId", ""))
			Next
		End If

		Dim format As New WaveFormat(48000, 16, 2)
		For Each rtmpnode As XmlNode In node.SelectNodes("rtmpPackageManagers/rtmpPackageManager")
			Dim rtmp As New rtmpSettings With {
				.Name = ReadString(rtmpnode, "Name", "Rtmp Encoder"),
				.Bitrate = ReadInteger(rtmpnode, "Bitrate", 32000),
				.Profile = CType([Enum].Parse(GetType(CodecProfile), ReadString(rtmpnode, "CodecProfile", "AACPlusStereo"), True), CodecProfile),
				.Id = ReadInteger(rtmpnode, "Id", 0),
				.InternallyTriggered = ReadBoolean(rtmpnode, "InternallyTriggered", False),
				.AudioDelay = ReadInteger(rtmpnode, "AudioDelay", 0),
				.DaysToKeep = ReadInteger(rtmpnode, "DaysToKeep", 7)}
			Dim packager As New RtmpBufferPackager(rtmp, format)
			eu.AddRTMPPackager(packager)
			For Each socketnode As XmlNode In rtmpnode.SelectNodes("Outputs/Output")
				packager.AddOutput(New RTMP.RTMPSocket With {
					.Id = ReadInteger(socketnode, "Id", -1),
					.Host = ReadString(socketnode, "Host", ""),
					.Name = ReadString(socketnode, "Name", ""),
					.PublishPath = ReadString(socketnode, "PublishPath", ""),
					.StreamName = ReadString(socketnode, "StreamName", ""),
					.Password = ReadString(socketnode, "Password", ""),
					.Port = ReadInteger(socketnode, "Port", 1935),
					.Username = ReadString(socketnode, "Username", "")})
			Next
		Next

		For Each icenode As XmlNode In node.SelectNodes("icecastPackageManagers/icecastPackageManager")
			Dim ice As New icecastSettings With {
				.Name = ReadString(icenode, "Name", "Icecast Encoder"),
				.Bitrate = ReadInteger(icenode, "Bitrate", 32000),
				.Profile = CType([Enum].Parse(GetType(CodecProfile), ReadString(icenode, "CodecProfile", "MP3Stereo"), True), CodecProfile),
				.Id = ReadInteger(icenode, "Id", 0),
				.InternallyTriggered = ReadBoolean(icenode, "InternallyTriggered", False),
				.AudioDelay = ReadInteger(icenode, "AudioDelay", 0),
				.DaysToKeep = ReadInteger(icenode, "DaysToKeep", 7)}
			Dim packager As New IcecastBufferPackager(ice, format)
			eu.AddIcecastPackager(packager)
			For Each socketnode As XmlNode In icenode.SelectNodes("Outputs/Output")
				packager.AddOutput(New Icecast.IcecastSocket With {
					.Id = ReadInteger(socketnode, "Id", -1),
					.Host = ReadString(socketnode, "Host", ""),
					.Name = ReadString(socketnode, "Name", ""),
					.PublishPath = ReadString(socketnode, "Mount", ""),
					.StreamName = ReadString(socketnode, "StreamName", ""),
					.Password = ReadString(socketnode, "Password", ""),
					.Port = ReadInteger(socketnode, "Port", 8000),
					.Username = ReadString(socketnode, "Username", ""),
					.Url = ReadString(socketnode, "URL", ""),
					.Genre = ReadString(socketnode, "Genre", ""),
					.Description = ReadString(socketnode, "Description", "")})
			Next
		Next

		' The unit's fingerprint assets are stored by id and taken from the global list.
		For Each assetnode As XmlNode In node.SelectNodes("fingerPrintAssets/asset")
			Dim asset As FingerPrintAsset = fingerprint.Find(Function(x) x.id.ToString = assetnode.InnerText)
			If asset IsNot Nothing Then eu.fingerprintlist.Add(asset)
		Next

		' The unit's GPIO ports, as SaveSettings writes them.
		For Each portnode As XmlNode In node.SelectNodes("axiaControlPorts/axiaControlPort")
			eu.ControlPorts.Add(ReadPort(portnode, New AxiaControl(ReadInteger(portnode, "Port", 0))))
		Next
		For Each portnode As XmlNode In node.SelectNodes("axiaStatusPorts/axiaStatusPort")
			eu.StatusPorts.Add(ReadPort(portnode, New AxiaStatus(ReadInteger(portnode, "Port", 0))))
		Next
		For Each portnode As XmlNode In node.SelectNodes("wsControlPorts/wsControlPort")
			eu.WSControlPorts.Add(ReadPort(portnode, New WSControl(ReadInteger(portnode, "Port", 0))))
		Next
		For Each portnode As XmlNode In node.SelectNodes("wsStatusPorts/wsStatusPort")
			eu.WSStatusPorts.Add(ReadPort(portnode, New WSStatus(ReadInteger(portnode, "Port", 0))))
		Next
		Return eu
	End Function

	''' <summary>
	''' The members of a GPIO port that Settings.xml keeps: Port and Pin1 to Pin5; enabled, pingroup
	''' and snakeMode of a control port; Server and the single Control or StatusObj of a Wheatstone port.
	''' </summary>
	Private Shared Function PortFields(ByVal port As Object) As List(Of String)
		Dim fields As New List(Of String) From {"Port", "Pin1", "Pin2", "Pin3", "Pin4", "Pin5"}
		If TypeOf port Is AxiaControl Then fields.AddRange({"enabled", "pingroup", "snakeMode"})
		If TypeOf port Is WSControl Then fields.AddRange({"Server", "Control"})
		If TypeOf port Is WSStatus Then fields.AddRange({"Server", "StatusObj"})
		Return fields
	End Function

	''' <summary>
	''' listName holding one itemName element for each GPIO port, its PortFields as children (an
	''' enum by name).
	''' </summary>
	Public Function CreatePortSettings(ByVal listName As String, ByVal itemName As String, ByVal ports As IEnumerable, ByVal doc As XmlDocument) As XmlNode
		Dim list As XmlNode = doc.CreateElement(listName)
		For Each port As Object In ports
			Dim item As XmlNode = list.AppendChild(doc.CreateElement(itemName))
			For Each field As String In PortFields(port)
				item.AppendChild(CreateSetting(field, CallByName(port, field, CallType.Get), doc))
			Next
		Next
		Return list
	End Function

	''' <summary>
	''' Sets the PortFields of port that its node holds, as CreatePortSettings writes them.
	''' </summary>
	Private Shared Function ReadPort(Of T)(ByVal portnode As XmlNode, ByVal port As T) As T
		For Each field As String In PortFields(port)
			Dim value As XmlNode = portnode.SelectSingleNode(field)
			If value Is Nothing Then Continue For
			Dim current As Object = CallByName(port, field, CallType.Get)
			CallByName(port, field, CallType.Let, If(TypeOf current Is [Enum], [Enum].Parse(current.GetType, value.InnerText, True), CObj(value.InnerText)))
		Next
		Return port
	End Function

	Private Sub LoadHLSOutput(ByVal eu As EncoderUnit, ByVal outputnode As XmlNode)
		Dim enabled As Boolean = ReadBoolean(outputnode, "Enabled", True)
		Dim name As String = ReadString(outputnode, "FriendlyName", "")
		Select Case ReadString(outputnode, "Type", "")
			Case [Enum].GetName(GetType(HLSOutputInterface.HLSOutputType), HLSOutputInterface.HLSOutputType.FILE)
				eu.AddFileOutputs(ReadString(outputnode, "Directory", ""), enabled, name)
			Case [Enum].GetName(GetType(HLSOutputInterface.HLSOutputType), HLSOutputInterface.HLSOutputType.FTP)
				eu.AddFTPOutputs(ReadString(outputnode, "Directory", ""), enabled, name, ReadString(outputnode, "Password", ""), ReadString(outputnode, "Username", ""), ReadInteger(outputnode, "Port", 21), ReadString(outputnode, "BaseAddress", ""))
			Case [Enum].GetName(GetType(HLSOutputInterface.HLSOutputType), HLSOutputInterface.HLSOutputType.SFTP)
				eu.AddSFTPOutputs(ReadString(outputnode, "Directory", ""), enabled, name, ReadString(outputnode, "Password", ""), ReadString(outputnode, "Username", ""), ReadInteger(outputnode, "Port", 22), ReadString(outputnode, "BaseAddress", ""))
			Case [Enum].GetName(GetType(HLSOutputInterface.HLSOutputType), HLSOutputInterface.HLSOutputType.WEBDAV)
				eu.AddWebDavOutputs("", enabled, name, ReadString(outputnode, "Password", ""), ReadString(outputnode, "Username", ""), ReadString(outputnode, "BaseAddress", ""))
			Case [Enum].GetName(GetType(HLSOutputInterface.HLSOutputType), HLSOutputInterface.HLSOutputType.S3)
				eu.AddS3Outputs(ReadString(outputnode, "Region", ""), ReadString(outputnode, "BucketName", ""), ReadString(outputnode, "BucketPath", ""), ReadString(outputnode, "AccessKey", ""), ReadString(outputnode, "SecretKey", ""), name, enabled)
			Case Else
				logger.Warn("Player_" & eu.playerid & " HLS output " & name & " has no known Type and is not loaded")
		End Select
	End Sub

	''' <summary>
	''' The handlers of a unit, new (AddNewPlayer) or loaded (LoadPlayerSettings).
	''' </summary>
	Private Sub AttachEncoderUnitHandlers(ByVal eu As EncoderUnit)
		AddHandler eu.UpdateAxia, AddressOf UpdateAxia
		AddHandler eu.UpdateWS, AddressOf UpdateWS
		AddHandler eu.ReloadPlayer, Sub(ByVal guid As String) ReloadPlayer(guid)
		AddHandler eu.SaveSettings, Sub() SaveSettings()
		AddHandler eu.UpdateEmber, AddressOf UpdateEmber
		AddHandler eu.DebugMessage, Sub(ByVal message As String)
										If http IsNot Nothing Then
											http.BroadcastDebugMessage(message)
										End If
									End Sub
		AddHandler eu.BroadcastMessage, Sub(ByVal message As String)
											If http IsNot Nothing Then
												http.BroadcastMessage(message)
											End If
										End Sub
		AddHandler eu.ClearAsioOutput, Sub(ByVal index As Integer)
										   AsioClear.Enqueue(New AsioClearObject(index))
									   End Sub
	End Sub

	''' <summary>
	''' The lowest free player id from 1, or -1 once the licence's PlayerCount units exist.
	''' </summary>
	Public Function GetNextID(ByVal units As List(Of EncoderUnit)) As Integer
		Dim maxUnits As Integer = If(EPLicence IsNot Nothing, EPLicence.PlayerCount, 0)
		If units.Count >= maxUnits Then Return -1
		For id As Integer = 1 To maxUnits + units.Count
			Dim candidate As Integer = id
			If Not units.Exists(Function(x) x.playerid = candidate) Then Return candidate
		Next
		Return -1
	End Function

	''' <summary>
	''' Connects to the Axia node's LWRP port at the address of the Axia receiver, logs in and asks
	''' for the version, the GPI/GPO states and the GPO configuration, and subscribes to changes.
	''' A socket error retries after 5 s until AxiaGPIO gives up (useAxia turns False).
	''' </summary>
	Public Sub StartAxiaGPIO()
		Try
			If Not AxiaGpioObj.useAxia Then
				axialogger.Info("Axia GPIO is off")
				Exit Sub
			End If
			If Axia Is Nothing Then
				Axia = TryCast(luaEngine.GetDataChannels.Find(Function(x) x.Type = "axia"), LuaEngine.AxiaRxDataChannel)
			End If
			If Axia Is Nothing Then
				axialogger.Warn("Axia GPIO: no Axia receiver with the node's address is set")
				Exit Sub
			End If
			If axiagpio IsNot Nothing Then
				axiagpio.Dispose()
			End If
			AxiaGpioObj.ClearStatus()
			axiagpio = New TCPConnection(Axia.IPAddress.ToString, If(Axia.Port > 0, Axia.Port, LwrpPort))
			AddHandler axiagpio.Connected, Sub(sender As TCPConnection)
											   AxiaGpioObj.AxiaConnected = True
											   axialogger.Info("Axia GPIO connected to " & Axia.IPAddress.ToString)
											   sender.SendData("LOGIN" & vbCrLf & "VER" & vbCrLf & "GPI" & vbCrLf & "GPO" & vbCrLf & "CFG GPO" & vbCrLf & "ADD GPI" & vbCrLf & "ADD GPO" & vbCrLf)
										   End Sub
			AddHandler axiagpio.Disconnected, Sub(sender As TCPConnection)
												  AxiaGpioObj.AxiaConnected = False
												  axialogger.Info("Axia GPIO disconnected")
												  ' A dropped connection is made again, unless OnStop ended Axia GPIO meanwhile.
												  Execute(Sub()
															  If AxiaGPIOThread IsNot Nothing AndAlso sender Is axiagpio Then StartAxiaGPIO()
														  End Sub, 5000)
											  End Sub
			AddHandler axiagpio.SockError, AddressOf AxiaGpioSocketError
			AddHandler axiagpio.DataReceived, AddressOf AxiaGpioDataReceived
			AxiaGpioObj.AddConnection(axiagpio)
			axiagpio.Connect()
		Catch ex As ThreadAbortException
		Catch ex As Exception
			axialogger.Error("Axia GPIO: " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' A GPO pin of an Axia port drives the units' control ports bound to it: a pulse type fires on
	''' the pin going low, a static type follows the pin (level is Asc of "L" or "H"), and reload
	''' reloads the unit on the pin going low. When initialState is True the pin levels come from
	''' the node's state list at connect time, and pulses and reloads are not fired.
	''' </summary>
	Public Sub ProcessDelayControl(ByVal eu As EncoderUnit, ByVal ctrllist As List(Of AxiaControl), ByVal level As Integer, ByVal pin As Integer, ByVal initialState As Boolean)
		For Each ctrl As AxiaControl In ctrllist
			Dim ctltype As AxiaControl.ControlType = CType(Helpers.GetPropertyValue(ctrl, "Pin" & pin), AxiaControl.ControlType)
			If ctltype = AxiaControl.ControlType.none Then Continue For
			logger.Info("Player_" & eu.playerid & " GPIO port " & ctrl.Port & " pin " & pin & " " & Chr(level) & " - " & [Enum].GetName(GetType(AxiaControl.ControlType), ctltype))
			If ctltype = AxiaControl.ControlType.reload Then
				If level = 76 AndAlso Not initialState Then eu.Reload()
			ElseIf ctltype >= AxiaControl.ControlType.static1 Then
				eu.setStaticGPIO(ctltype, level)
				If useEmberPlus Then eu.setStaticGPIOEmberPlus(ctltype, level)
			ElseIf level = 76 AndAlso Not initialState Then
				eu.setPulseGPIO(ctltype)
				If useEmberPlus Then eu.setPulseGPIOEmberPlus(ctltype)
			End If
		Next
	End Sub

	''' <summary>
	''' An element named name holding value as text (Nothing gives an empty element).
	''' </summary>
	Public Function CreateSetting(ByVal name As String, ByVal value As Object, ByVal doc As XmlDocument) As XmlNode
		Dim node As XmlNode = doc.CreateElement(name)
		If value IsNot Nothing Then
			node.InnerText = Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)
		End If
		Return node
	End Function

	''' <summary>
	''' Replaces Thread.Sleep: action runs after timeoutInMilliseconds on the thread pool.
	''' </summary>
	Public Async Function Execute(ByVal action As Action, ByVal timeoutInMilliseconds As Integer) As Task
		If timeoutInMilliseconds < 1 Then timeoutInMilliseconds = 1
		Await Task.Delay(timeoutInMilliseconds)
		action()
	End Function

	''' <summary>
	''' The value of key in an LWRP line, as KEY:value or KEY value; a quoted value keeps its
	''' quotes. "VER LWRP:1.4 DEVN:""xNode"" NGPI:8" gives "8" for NGPI and """xNode""" for DEVN;
	''' a missing key gives "".
	''' </summary>
	Public Function get_lwrpval(ByVal line As String, ByVal key As String) As String
		Dim m As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(line, "(^|\s)" & System.Text.RegularExpressions.Regex.Escape(key) & "(:|\s+)(""[^""]*""|\S+)", System.Text.RegularExpressions.RegexOptions.IgnoreCase)
		If m.Success Then
			Return m.Groups(3).Value
		End If
		Return ""
	End Function

	''' <summary>
	''' Sends a unit's GPI/CFG line to the Axia node.
	''' </summary>
	Public Sub UpdateAxia(ByVal msg As String)
		Try
			If axiagpio IsNot Nothing AndAlso AxiaGpioObj IsNot Nothing AndAlso AxiaGpioObj.AxiaConnected Then
				axialogger.Info("AXIA Send - " & msg)
				axiagpio.SendData(msg)
			End If
			SendAxiaWebSocket(msg)
		Catch ex As Exception
			axialogger.Error("AXIA Send - " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Sends a unit's SLIO line to the Wheatstone blade named server (by name or address).
	''' </summary>
	Public Sub UpdateWS(ByVal msg As String, ByVal server As String)
		Try
			For Each blade In wheatstoneblades
				If IsBlade(blade.Key, blade.Value, server) AndAlso blade.Value.IsConnected Then
					logger.Info("Wheatstone Send " & blade.Key.name & " - " & msg)
					blade.Value.SendData(msg)
				End If
			Next
		Catch ex As Exception
			logger.Error("Wheatstone Send - " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' Passes a unit's status change to the Ember+ consumers as the parameter
	''' CleanStream/Player_&lt;id&gt;/&lt;status&gt;.
	''' </summary>
	Public Sub UpdateEmber(ByVal playerid As Integer, ByVal status As AxiaStatus.Status, ByVal state As Boolean)
		Try
			If emberplus IsNot Nothing Then
				Dim path As String = "CleanStream/Player_" & playerid & "/" & [Enum].GetName(GetType(AxiaStatus.Status), status)
				logger.Debug("Ember+ " & path & "=" & state)
				emberplus.UpdateParameter(path, state)
			End If
		Catch ex As Exception
			logger.Error("Ember+ - " & ex.Message)
		End Try
	End Sub

	''' <summary>
	''' The Quartz scheduler of the service, with the global trigger listener and the daily log
	''' purge.
	''' </summary>
	Public Class ScheduleEngineHost
		Public Scheduler As IScheduler
		Private ReadOnly logger As ILog

		Public Sub New(ByVal logger As ILog)
			Me.logger = logger
		End Sub

		Public Sub Start(ByVal logpath As String, ByVal keepsLogsForDays As Integer)
			Dim props As New System.Collections.Specialized.NameValueCollection From {
				{"quartz.scheduler.instanceName", "CleanStreamScheduler_" & Guid.NewGuid.ToString("N")},
				{"quartz.threadPool.threadCount", "2"}
			}
			Scheduler = New StdSchedulerFactory(props).GetScheduler().Result
			Scheduler.ListenerManager.AddTriggerListener(New Global.CleanStreamService.Quartz.Listeners.Listeners.TriggerListener(logger), EverythingMatcher(Of TriggerKey).AllTriggers())
			Scheduler.Start().Wait()
			ScheduleLogPurge(logpath, keepsLogsForDays)
		End Sub

		''' <summary>
		''' Purges now and then every 24 hours; 0 days keeps every log.
		''' </summary>
		Public Sub ScheduleLogPurge(ByVal logpath As String, ByVal keepsLogsForDays As Integer)
			Dim jobkey As New JobKey("LogPurge", "CleanStream")
			Scheduler.DeleteJob(jobkey).Wait()
			Dim job As IJobDetail = JobBuilder.Create(Of LogPurgeJob)().WithIdentity(jobkey).UsingJobData("logpath", logpath).UsingJobData("days", keepsLogsForDays).Build()
			Dim trigger As ITrigger = TriggerBuilder.Create().WithIdentity("LogPurgeTrigger", "CleanStream").StartNow().WithSimpleSchedule(Sub(x) x.WithIntervalInHours(24).RepeatForever()).Build()
			Scheduler.ScheduleJob(job, trigger).Wait()
		End Sub

		Public Async Function GetTriggers() As Task(Of String)
			Dim triggers As New JArray
			If Scheduler Is Nothing Then Return triggers.ToString()
			For Each key As TriggerKey In Await Scheduler.GetTriggerKeys(GroupMatcher(Of TriggerKey).AnyGroup()).ConfigureAwait(False)
				Dim trigger As ITrigger = Await Scheduler.GetTrigger(key).ConfigureAwait(False)
				If trigger Is Nothing Then Continue For
				Dim nextfire As DateTimeOffset? = trigger.GetNextFireTimeUtc()
				Dim previousfire As DateTimeOffset? = trigger.GetPreviousFireTimeUtc()
				triggers.Add(New JObject(New JProperty("name", key.Name),
										 New JProperty("group", key.Group),
										 New JProperty("job", trigger.JobKey.Name),
										 New JProperty("next", If(nextfire.HasValue, nextfire.Value.ToString("o"), "")),
										 New JProperty("previous", If(previousfire.HasValue, previousfire.Value.ToString("o"), ""))))
			Next
			Return triggers.ToString()
		End Function

		Public Sub Shutdown()
			Try
				If Scheduler IsNot Nothing Then Scheduler.Shutdown(False).Wait()
			Catch ex As Exception
				logger.Error("Scheduler shutdown: " & ex.Message)
			End Try
		End Sub
	End Class

	''' <summary>
	''' Deletes the files under logpath (and its sub-folders) last written more than days days ago.
	''' </summary>
	<DisallowConcurrentExecution()>
	Public Class LogPurgeJob
		Implements IJob

		Public Function Execute(ByVal context As IJobExecutionContext) As Task Implements IJob.Execute
			Dim logpath As String = context.MergedJobDataMap.GetString("logpath")
			Dim days As Integer = context.MergedJobDataMap.GetInt("days")
			If days > 0 AndAlso Directory.Exists(logpath) Then
				Dim cutoff As DateTime = DateTime.Now.AddDays(-days)
				Dim purged As Integer = 0
				For Each file As String In Directory.GetFiles(logpath, "*", SearchOption.AllDirectories)
					Try
						If IO.File.GetLastWriteTime(file) < cutoff Then
							IO.File.Delete(file)
							purged += 1
						End If
					Catch ex As Exception
						If logger IsNot Nothing Then logger.Warn("Log purge: " & file & " - " & ex.Message)
					End Try
				Next
				If logger IsNot Nothing Then logger.Info("Log purge: " & purged & " file(s) older than " & days & " day(s) removed")
			End If
			Return Task.CompletedTask
		End Function
	End Class
End Class
