' Handles Axia LWRP GPIO traffic, the lifecycle of encoder units and delayed-manifest licensing
' for the CleanStream Windows service. Received Axia text is split into lines. Each line is echoed
' to web clients and then parsed: device-info lines fill AxiaGpioObj, CFG GPO lines set snakeMode
' on matching control ports and request one SaveSettings, and GPI/GPO lines update
' gpilist/gpolist. GPO levels also drive ProcessDelayControl on each encoder unit that owns the
' pin group. EncoderUnits is the shared list that the add, delete, reload, stop and licence code
' all walk, mostly under SyncLock on the list itself, and Option Compare Text makes = and <> on
' strings case-insensitive.
Option Compare Text

Imports CleanStreamService.EncoderUnit
Imports System.Threading
Imports System.IO
Imports NAudio.Lame
Imports System.Xml
Imports System.ServiceProcess
Imports System.ComponentModel
Imports log4net
Imports System.IO.Ports
Imports System.Text
Imports System.Net.Sockets
Imports CleanStreamService.EncoderUnit.LameSetting
Imports System.Timers
Imports CSAuth
Imports System.Text.RegularExpressions
Imports System.Web
Imports NAudio.Utils
Imports NAudio.CoreAudioApi
Imports NAudio.Wave
Imports VB = Microsoft.VisualBasic
Imports System.Security.Cryptography
Imports System.Security.Cryptography.X509Certificates
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Runtime.CompilerServices
Imports Quartz.Impl
Imports Quartz
Imports Quartz.Util
Imports Quartz.Impl.Calendar
Imports Quartz.Collection
Imports NAudio
Imports MailKit
Imports MailKit.Net
Imports MailKit.Net.Smtp

Partial Public Class CleanStream
	Inherits ServiceBase


	Public db As LiteDB.LiteDatabase
	Public AxiaGPIOThread As Thread

	''' <summary>
	''' Wraps one Axia line as [{"axiamsg":[{"axiamsg":Data}]}] and broadcasts it to web clients;
	''' empty lines and any error are silently dropped.
	''' </summary>
	Public Sub SendAxiaWebSocket(ByVal Data As String)
		Try
			If Data <> "" Then
				Dim root As New JArray
				Dim messages As New JArray
				Dim message As JObject
				message = New JObject(New JProperty("axiamsg", Data))
				messages.Add(message)
				root.Add(New JObject(New JProperty("axiamsg", messages)))
				If http IsNot Nothing Then
					http.BroadcastAxiaMessage(root.ToString())
				End If
			End If
		Catch ex As Exception

		End Try
	End Sub

	Public axiagpio As TCPConnection
	Public AxiaGpioObj As AxiaGPIO
	Public Sub AxiaGpioSocketError(ByVal message As String, ByVal sender As TCPConnection)
		' Assigning adds to the counter: past connectMax errors AxiaGPIO turns useAxia off.
		AxiaGpioObj.connectCounter = 1
		' Marked disconnected before the reconnect is scheduled, so other code reading
		' AxiaConnected sees the loss at once.
		AxiaGpioObj.AxiaConnected = False
		axialogger.Error("Axia Socket Error - " + message)
		' The cached pin states are cleared so that nothing from the lost connection is kept while
		' StartAxiaGPIO is handed to Execute with 5000, unless OnStop ended Axia GPIO meanwhile.
		gpilist.Clear()
		gpolist.Clear()
		Execute(Sub()
					' The sender check stops an error from an older, replaced connection from
					' restarting GPIO over the current one.
					If AxiaGPIOThread IsNot Nothing AndAlso sender Is axiagpio Then StartAxiaGPIO()
				End Sub, 5000)
	End Sub

	Public Sub AxiaGpioDataReceived(ByVal sender As TCPConnection, ByVal Data As String, ByVal BytesReceived As Long)
		Dim saveSettingsNeeded As Boolean = False
		axialogger.Info("AXIA Receieve - " + Data)
		' Splits on single CR and LF characters, so a CRLF leaves an empty entry between lines;
		' SendAxiaWebSocket ignores it and no branch below matches it.
		Dim lines() As String = Data.Split({Chr(13), Chr(13), Chr(10)})
		For i As Integer = 0 To lines.Count - 1
			Try
			SendAxiaWebSocket(lines(i))
			' Branch order matters: the VER line carries NGPO/NGPI and would otherwise match the
			' GPI test, and CFG GPO lines would otherwise match the plain GPO test.
			If lines(i).Contains("VER LWRP") Then
				AxiaGpioObj.ngpo = get_lwrpval(lines(i), "NGPO")
				AxiaGpioObj.ngpi = get_lwrpval(lines(i), "NGPI")
				AxiaGpioObj.nsrc = get_lwrpval(lines(i), "NSRC")
				AxiaGpioObj.ndst = get_lwrpval(lines(i), "NDST")
				AxiaGpioObj.lwrp = get_lwrpval(lines(i), "LWRP")
				AxiaGpioObj.devn = get_lwrpval(lines(i), "DEVN")
				AxiaGpioObj.sysv = get_lwrpval(lines(i), "SYSV")

				Dim root As New JArray
				Dim message As JObject
				' The whole AxiaGpioObj is serialized to a JSON string and stored as the
				' property's value, so clients receive JSON text nested inside JSON.
				message = New JObject(New JProperty("axiagpio", JsonConvert.SerializeObject(AxiaGpioObj)))
				root.Add(message)
				If http IsNot Nothing Then
					http.BroadcastAxiaMessage(root.ToString())
				End If
			ElseIf lines(i).Contains("CFG GPO") Then	'GPO1  2  CFG GPO 146  240  ENAD SRCA "153" 
				ProcessCFGGPO(lines(i))
				Dim root As New JArray
				Dim messages As New JArray
				Dim message As New JObject(New JProperty("axiamsg", lines(i)))
				messages.Add(message)
				root.Add(New JObject(New JProperty("axiamsg", messages)))
				If http IsNot Nothing Then
					http.BroadcastMessage(root.ToString())
				End If
				' The save is deferred until every line of this chunk has been handled, so a burst
				' of CFG GPO lines costs one SaveSettings.
				saveSettingsNeeded = True
			ElseIf lines(i).Contains("GPI") Then	'Updates global variable
				UpdateGlobalGPI(lines(i))
			ElseIf lines(i).Contains("GPO") Then	'Updates global variable
				ProcessGPOMessage(lines(i))
			End If
			Catch ex As Exception
				axialogger.Error("AXIA Receive - " & lines(i) & " - " & ex.Message)
			End Try
		Next
		If saveSettingsNeeded Then
			Try
				SaveSettings()
			Catch ex As Exception
				axialogger.Error("AXIA SaveSettings - " & ex.Message)
			End Try
		End If
	End Sub

	''' <summary>
	''' Records the five-character pin state of a GPO line, e.g. "146 lHhLl" gives key 146 and value
	''' "lHhLl"; CFG lines are skipped.
	''' </summary>
	Public Sub UpdateGlobalGPO(ByVal msg As String)
		If Not msg.Contains("CFG") Then
			msg = msg.Replace("GPO ", "")
			Dim GPO As String = Left(msg, msg.IndexOf(" "))
			Dim GPOVal As String = Right(msg, 5)
			' gpolist is keyed by Integer, so the pin-group text is converted to a number here.
			If gpolist.ContainsKey(GPO) Then
				gpolist.Item(GPO) = GPOVal
			Else
				gpolist.Add(GPO, GPOVal)
			End If
		End If
	End Sub

	''' <summary>
	''' Same parsing as UpdateGlobalGPO for GPI lines, with no CFG filter; the caller only routes
	''' lines that lack CFG GPO.
	''' </summary>
	Public Sub UpdateGlobalGPI(ByVal msg As String)
		msg = msg.Replace("GPI ", "")
		Dim GPI As String = Left(msg, msg.IndexOf(" "))
		Dim GPIVal As String = Right(msg, 5)
		If gpilist.ContainsKey(GPI) Then
			gpilist.Item(GPI) = GPIVal
		Else
			gpilist.Add(GPI, GPIVal)
		End If
	End Sub

	''' <summary>
	''' Latest known pin states per pin group, emptied on socket errors so stale levels are not
	''' reused after a reconnect.
	''' </summary>
	Public gpolist As Dictionary(Of Integer, String)
	Public gpilist As Dictionary(Of Integer, String)

	''' <summary>
	''' E.g. "CFG GPO 146  240  ENAD SRCA "153"" gives pingroup "146" and snakeMode "153" (quotes
	''' stripped) on every enabled control port of every unit bound to group 146.
	''' </summary>
	Public Sub ProcessCFGGPO(ByVal msg As String)	'CFG GPO 146  240  ENAD SRCA "153" 
		Try
			msg = msg.Replace("CFG GPO ", "")
			Dim pingroup As String = Left(msg, msg.IndexOf(" "))
			Dim snakemode As String = get_lwrpval(msg, "SRCA")
			snakemode = snakemode.Replace("""", "")
			For i As Integer = 0 To EncoderUnits.Count - 1
				Dim ctrllist As List(Of AxiaControl) = EncoderUnits(i).ControlPorts.FindAll(Function(x) x.enabled = True And VB.LCase(x.pingroup) = VB.LCase(pingroup))
				If ctrllist IsNot Nothing Then
					For c As Integer = 0 To ctrllist.Count - 1
						ctrllist(c).snakeMode = snakemode
					Next
				End If
			Next
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Handles a live GPO state line such as "GPO 146 lHhLl": the last five characters are the
	''' pins, and positions 1 to 5 are passed as the pin index.
	''' </summary>
	Public Sub ProcessGPOMessage(ByVal msg As String)
		Dim level As Integer
		Try
			msg = msg.Replace("GPO ", "")
			Dim pingroup As String = Left(msg, msg.IndexOf(" "))
			Dim chars As String = Right(msg, 5)
			UpdateGlobalGPO(msg)
			Dim EncoderUnitList As New List(Of EncoderUnit)
			For i As Integer = 0 To EncoderUnits.Count - 1
				Dim ctrllist As List(Of AxiaControl) = EncoderUnits(i).ControlPorts
				' Find, not FindAll, so each unit is listed once even when several of its ports
				' share the pin group.
				If ctrllist.Find(Function(x) x.enabled = True And VB.LCase(x.pingroup) = VB.LCase(pingroup)) IsNot Nothing Then
					EncoderUnitList.Add(EncoderUnits(i))
				End If
			Next
			For i As Integer = 0 To EncoderUnitList.Count - 1
				For ichars As Integer = 1 To 5
					level = Asc(GetChar(chars, ichars))
					' 76 and 72 are the ASCII codes of uppercase L and H. Lowercase and other
					' characters are ignored, so for "lHhLl" only pin 2 (H) and pin 4 (L) call
					' ProcessDelayControl.
					If (level = 76) Or (level = 72) Then
						Dim ctrllist As List(Of AxiaControl) = EncoderUnitList(i).ControlPorts.FindAll(Function(x) x.enabled = True And VB.LCase(x.pingroup) = VB.LCase(pingroup))
						If ctrllist IsNot Nothing Then
							ProcessDelayControl(EncoderUnitList(i), ctrllist, level, ichars, False)
						End If
					End If
				Next
			Next
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Tries three sources in turn and returns Nothing when all fail: sslCertPath as a thumbprint
	''' in the LocalMachine personal store, then as a certificate file opened with sslCertPass, then
	''' as a _guid key in the LiteDB sslcertificates collection.
	''' </summary>
	Public Function TryLoadCert() As X509Certificates.X509Certificate2
		Dim cert As X509Certificates.X509Certificate2
		Dim store As New X509Store(StoreName.My, StoreLocation.LocalMachine)
		store.Open(OpenFlags.ReadOnly)
		Try
			' Non-hex characters such as spaces or colons from a copied thumbprint are stripped
			' and the rest uppercased; validOnly False lets expired or untrusted certificates
			' match too.
			Dim hash As String = Regex.Replace(sslCertPath, "[^\da-fA-F]", String.Empty).ToUpper()
			Dim foundCerts As X509Certificate2Collection = store.Certificates.Find(X509FindType.FindByThumbprint, hash, False)
			If foundCerts.Count > 0 Then
				Return foundCerts(0)
			End If
		Catch ex As Exception
			'do nothing
		End Try
		Try
			cert = New X509Certificates.X509Certificate2(sslCertPath, sslCertPass)
			Return cert
		Catch ex As Exception
			'do nothing try to find it in the database
			Try
				Dim certcollection As LiteDB.LiteCollection(Of sslcertificates) = db.GetCollection(Of sslcertificates)("sslcertificates")
				certcollection.EnsureIndex(Function(x) x._guid, False)
				Dim cert_obj As sslcertificates = certcollection.FindOne(Function(x) x._guid.Equals(sslCertPath))
				If cert_obj IsNot Nothing Then
					' Database entries name a file in the cert folder under the service base
					' directory; the stored password is decoded before use, and the record is
					' flagged isActive once loading succeeds.
					Dim certpath As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cert", cert_obj.Filename)
					Dim certpass As String = PasswordHash.Decode(cert_obj.Password)
					cert = New X509Certificates.X509Certificate2(certpath, certpass)
					cert_obj.isActive = True
					certcollection.Update(cert_obj)
				End If
				Return cert
			Catch ex2 As Exception
				'do nothing
				Return Nothing
			End Try
		End Try
	End Function

	Public sslCertPath As String
	Public sslCertPass As String

	''' <summary>
	''' Rebuilds a single unit from Settings.xml and returns True only when exactly one EncoderUnit
	''' node has the unit's PlayerID; otherwise nothing is stopped and False is returned.
	''' </summary>
	Public Function ReloadPlayer(ByVal guid As String)
		Dim e_unit As EncoderUnit = EncoderUnits.Find(Function(x) x.EncoderUnitGuid.ToString = guid)
		If e_unit IsNot Nothing Then
			Dim playerid As Integer = e_unit.playerid
			Dim xmlDoc As New XmlDocument()
			xmlDoc.Load(My.Application.Info.DirectoryPath & "\Settings.xml")
			Dim matchnodes As XmlNodeList = xmlDoc.SelectNodes("//EncoderUnit[Settings/PlayerID='" & playerid & "']")
			If matchnodes.Count = 1 Then
				Dim root As New JArray
				Dim message As JObject
				message = New JObject(New JProperty("msg", "{""guid"":""" & guid & """, ""status"":""reload""}"))
				root.Add(message)
				If http IsNot Nothing Then
					' Clients are told of the reload before the unit is unregistered from Lua and
					' stopped, then the unit is rebuilt from the matched node after a 5-second
					' wait.
					http.BroadcastMessage(root.ToString())
				End If
				UnregisterUnitFromLua(e_unit)
				e_unit.StopEncoderUnit()
				EncoderUnits.Remove(e_unit)
				Thread.Sleep(5000)
				LoadPlayerSettings(matchnodes, xmlDoc, 0)
				' The reloaded unit may bring DelayedManifestLicensed back from settings, so the
				' licence cap is applied again.
				EnforceDelayedManifestLicence()
				Return True
			End If
		End If
		Return False
	End Function

	Public waveMode As WaveOutputMode
	Public Sub ReloadAllPlayers(ByVal e As EventArgs)
		ReloadAllPlayersThreadSafe(Me, e)
	End Sub

	''' <summary>
	''' Stops and clears every unit under the list lock, stops ASIO output, waits 5 seconds, then
	''' reloads all settings on a new STA thread with reload set to True.
	''' </summary>
	Public Function ReloadAllPlayersThreadSafe(ByVal sender As Object, ByVal e As EventArgs)
		SyncLock EncoderUnits
			For i As Integer = 0 To EncoderUnits.Count - 1
				EncoderUnits(i).StopEncoderUnit()
			Next
			EncoderUnits.Clear()
		End SyncLock

		If _asioout IsNot Nothing Then
			_asioout.StopAsio()
		End If

		Thread.Sleep(5000)
		EncoderUnitThread = Nothing
		EncoderUnitThread = New Thread(AddressOf LoadSettings)
		EncoderUnitThread.SetApartmentState(ApartmentState.STA)
		EncoderUnitThread.Start(New ReloadSettings() With {.EncoderUnits = EncoderUnits, .reload = True})
		Return True
	End Function

	Public _asioout As ccAsioOut

	''' <summary>
	''' Starts one thread per unit so units load concurrently instead of one after another.
	''' </summary>
	Private Sub StartEncoderUnits()
		For i As Integer = 0 To EncoderUnits.Count - 1
			Dim thread As New Thread(AddressOf StartEncoderUnit)
			thread.Start(EncoderUnits(i))
		Next
	End Sub

	Public Sub StartEncoderUnit(ByVal encoder As EncoderUnit)
		encoder.StartLoad()
	End Sub

	Public Sub Restart()	'this needs to be called in a separate thread
		Dim _thread As New Thread(AddressOf RestartThread)
		_thread.Start()
	End Sub

	''' <summary>
	''' Runs OnStop and then OnStart with a single empty argument, reusing the normal service start
	''' path.
	''' </summary>
	Public Sub RestartThread()
		Me.OnStop()
		Me.OnStart(New String() {""})
	End Sub

	''' <summary>
	''' Tears down in order: the HTTP server and thread, every encoder unit, HLS serving, Axia GPIO,
	''' the loader and TCP control threads, the control server, Ember+, Wheatstone blades, the
	''' manifest timer and Lua. The list is cleared last so a following OnStart begins empty.
	''' </summary>
	Protected Overrides Sub OnStop()
		http.Disconnect()
		HTTPThread.Abort()
		HTTPThread = Nothing
		For i As Integer = 0 To EncoderUnits.Count - 1
			EncoderUnits(i).StopEncoderUnit()
		Next
		httpHLS.Stop()
		HTTPHLSThread.Abort()
		HTTPHLSThread = Nothing
		If axiagpio IsNot Nothing Then
			axiagpio.Disconnect()
			axiagpio.Dispose()
			' Axia GPIO starts after the units load, so a stop before that finds no thread.
			If AxiaGPIOThread IsNot Nothing Then AxiaGPIOThread.Abort()
			' Clearing this reference is what the pending reconnect in AxiaGpioSocketError checks
			' before restarting GPIO.
			AxiaGPIOThread = Nothing
		End If
		EncoderUnitThread.Abort()
		EncoderUnitThread = Nothing
		TcpControlThread.Abort()
		TcpControlThread = Nothing
		new_server.stop_server = True
		new_server.StopListening()
		new_server = Nothing
		If emberplus IsNot Nothing Then emberplus.Dispose()
		StopWheatstoneBlades()
		If DelayedManifestTimer IsNot Nothing Then DelayedManifestTimer.Dispose()
		If luaEngine IsNot Nothing Then
			luaEngine.Dispose()
		End If
		EncoderUnits.Clear()
	End Sub

	Public Sub AddNewPlayer()
		Dim newid As Integer = -1
		' GetNextID returning -1 means no id could be allocated, and then nothing is created.
		newid = GetNextID(EncoderUnits)
		If newid <> -1 Then
			Dim eu As New EncoderUnit(New EncoderUnitSettings(), logger, LameList, newid, mailsettings) With {.EPLicence = EPLicence}
			eu._asioout = _asioout
			' The unit's output and input modes follow the service-wide waveMode; the package
			' manager name replaces spaces, e.g. "EncoderUnit 3" becomes "EncoderUnit_3".
			If waveMode = WaveOutputMode.ASIO Then
				eu.WaveOutMode = WaveOutputMode.ASIO
				eu.AudioInputMode = AudioInputInterface.WaveInputMode.ASIO
				eu.AudioInput = New AudioInputASIO
			ElseIf waveMode = WaveOutputMode.WAVEOUT Then
				eu.WaveOutMode = WaveOutputMode.WAVEOUT
				eu.AudioInputMode = AudioInputInterface.WaveInputMode.WAVEIN
				eu.AudioInput = New AudioInputWAVEIN
			ElseIf waveMode = WaveOutputMode.WASAPI Then
				eu.WaveOutMode = WaveOutputMode.WASAPI
				eu.AudioInputMode = AudioInputInterface.WaveInputMode.WASAPI
				eu.AudioInput = New AudioInputWASAPI
			ElseIf waveMode = WaveOutputMode.RTP Then
				eu.WaveOutMode = WaveOutputMode.RTP
				eu.AudioInputMode = AudioInputInterface.WaveInputMode.RTP
				eu.AudioInput = New AudioInputRTP()
			End If
			AttachEncoderUnitHandlers(eu)
			eu.EncoderUnitGuid = Guid.NewGuid
			eu.EncoderUnitName = "EncoderUnit " & eu.playerid
			eu.LoadPackageManager(eu.EncoderUnitName.Replace(" ", "_"), 5, 10)
			SyncLock EncoderUnits
				EncoderUnits.Add(eu)
			End SyncLock
			' In ASIO mode the shared ASIO output is told to pick up the list again so it includes
			' the new unit.
			If waveMode = WaveOutputMode.ASIO Then
				If _asioout IsNot Nothing Then
					_asioout.LoadEncoderUnits()
				End If
			End If
			RegisterUnitWithLua(eu)
			eu.StartLoad()
			' The unit is registered with Lua and started on the calling thread before settings
			' are saved.
			SaveSettings()
		End If
	End Sub

	Public Sub DeletePlayer(ByVal guid As String)
		' The lookup, stop, removal and save all happen under the list lock, so no other locked
		' walk sees a half-removed unit.
		SyncLock EncoderUnits
			Dim e_unit As EncoderUnit = EncoderUnits.Find(Function(x) x.EncoderUnitGuid.ToString = guid)
			If e_unit IsNot Nothing Then
				UnregisterUnitFromLua(e_unit)
				e_unit.StopEncoderUnit()
				EncoderUnits.Remove(e_unit)
				SaveSettings()
			End If
		End SyncLock
	End Sub

	Public Sub StopCSControlServer()
		new_server.stop_server = True
		new_server.StopListening()
		new_server = Nothing
	End Sub

	''' <summary>
	''' Shared across instances; the source of the delayed-manifest cap, and a missing licence gives
	''' a cap of 0.
	''' </summary>
	Private Shared EPLicence As Licence

	''' <summary>
	''' Keeps the feature on the first licensed units in list order up to the cap. With cap 2 and
	''' units A(on) B(off) C(on) D(on), A and C keep it, D is revoked with a warning, and B and D
	''' lose all time-shifted manifests.
	''' </summary>
	Public Sub EnforceDelayedManifestLicence()
		Dim maxUnits As Integer = If(EPLicence IsNot Nothing, EPLicence.DelayedManifestCount, 0)
		Dim licensedSoFar As Integer = 0
		SyncLock EncoderUnits
			For Each eu As EncoderUnit In EncoderUnits
				If eu.DelayedManifestLicensed AndAlso licensedSoFar < maxUnits Then
					licensedSoFar += 1
				Else
					If eu.DelayedManifestLicensed Then
						logger.Warn("Delayed-manifest licence cap (" & maxUnits & ") exceeded - revoking feature on encoder " & eu.playerid & " (" & eu.EncoderUnitName & ")")
					End If
					eu.DelayedManifestLicensed = False
					RemoveAllTimeShiftedManifests(eu)
				End If
			Next
		End SyncLock
	End Sub

	' Guards against overlapping timer ticks.
	Private delayedManifestScheduleRunning As Integer = 0

	Public Sub CheckDelayedManifestSchedules(sender As Object, e As Timers.ElapsedEventArgs)
		' Sets the flag to 1 only when it was 0, so a tick arriving while another is still running
		' returns at once.
		If Interlocked.CompareExchange(delayedManifestScheduleRunning, 1, 0) <> 0 Then
			Return
		End If
		Try
			Dim mutated As Boolean = False
			' Snapshot under the EncoderUnits collection lock.
			Dim snapshot As New List(Of EncoderUnit)
			' Copying the list lets the slow schedule work run without holding the lock that add,
			' delete and reload need.
			SyncLock EncoderUnits
				For Each eu As EncoderUnit In EncoderUnits
					snapshot.Add(eu)
				Next
			End SyncLock

			For Each eu As EncoderUnit In snapshot
				If Not eu.DelayedManifestLicensed Then
					Continue For
				End If
				If eu.HLSPackageManager Is Nothing Then
					Continue For
				End If

				' ApplyMostRecent returns True if a pending schedule landed on
				' the manifest; SaveSettings at the end of the tick persists it.
				Dim manifests() As HLS.TimeShiftedManifestConfig = eu.HLSPackageManager.TimeShiftedManifests.ToArray()
				For Each tsMan As HLS.TimeShiftedManifestConfig In manifests
					Dim applied As String = Nothing
					Dim fired As Boolean = HLS.ManifestOffsetSchedule.ApplyMostRecent(tsMan, applied)
					If fired Then
						logger.Info("Delayed-manifest schedule fired on encoder " & eu.playerid & " (" & eu.EncoderUnitName & "): " & applied)
						mutated = True
					End If
				Next
			Next

			If mutated Then
				SaveSettings()
			End If
		Catch ex As Exception
			logger.Error("CheckDelayedManifestSchedules: " & ex.Message)
		Finally
			' Reset in Finally so an exception cannot leave the flag at 1 and block every later
			' tick.
			Interlocked.Exchange(delayedManifestScheduleRunning, 0)
		End Try
	End Sub

	' Removes every time-shifted manifest attached to the encoder.
	Public Sub RemoveAllTimeShiftedManifests(eu As EncoderUnit)
		If eu Is Nothing OrElse eu.HLSPackageManager Is Nothing Then
			Exit Sub
		End If
		' Names are gathered first so the manifest collection is not changed while it is being
		' enumerated.
		Dim removed As New List(Of String)
		For Each tsMan As HLS.TimeShiftedManifestConfig In eu.HLSPackageManager.TimeShiftedManifests
			removed.Add(tsMan.Name)
		Next
		For Each n As String In removed
			eu.HLSPackageManager.RemoveTimeShiftedManifest(n)
		Next
		If removed.Count > 0 Then
			logger.Warn("Removed " & removed.Count & " time-shifted manifest(s) from encoder " & eu.playerid)
		End If
	End Sub

	Public HTTPThread As Thread
	Public HTTPHLSThread As Thread
	Public EncoderUnitThread As Thread
	Public TcpControlThread As Thread
	''' <summary>
	''' The shared unit list; mutating code takes SyncLock on this object.
	''' </summary>
	Public EncoderUnits As EncoderList(Of EncoderUnit)
	Public Shared logger As log4net.ILog
	Public axialogger As log4net.ILog
	Public http As HTTPLuaEngine
	Public httpHLS As HttpHLS
	Public LameList As List(Of PlayerLameClass)
	Public new_server As tcpServer

	Friend WithEvents CleanStreamService As ServiceController
	Private mailsettings As EmailSettings
	Public AsioClear As Queue(Of AsioClearObject)
	Public emberplus As GlowListener

	Public luaEngine As LuaEngine.Engine
	Public Axia As LuaEngine.AxiaRxDataChannel
End Class
