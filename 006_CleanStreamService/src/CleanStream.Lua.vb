Option Compare Text

Imports System.IO
Imports log4net

Partial Public Class CleanStream

	Public DelayedManifestTimer As System.Timers.Timer
	Private luaReceiverLogs As New Dictionary(Of Integer, ILog)

	''' <summary>
	''' CheckDelayedManifestSchedules runs every 30 s (the schedules are set to the minute).
	''' </summary>
	Public Sub StartDelayedManifestTimer()
		If DelayedManifestTimer IsNot Nothing Then DelayedManifestTimer.Dispose()
		DelayedManifestTimer = New System.Timers.Timer(30000) With {.AutoReset = True}
		AddHandler DelayedManifestTimer.Elapsed, AddressOf CheckDelayedManifestSchedules
		DelayedManifestTimer.Start()
	End Sub

	''' <summary>
	''' The unit and every packager of it (HLS, RTMP, Icecast) go to the Lua engine, so that
	''' metadata from Lua, the TCP control and the API reaches them by packager id.
	''' </summary>
	Public Sub RegisterUnitWithLua(ByVal eu As EncoderUnit)
		luaEngine.AddEncoder(eu)
		If eu.HLSPackageManager IsNot Nothing Then luaEngine.AddPackager(eu.HLSPackageManager)
		For Each rtmp As RtmpBufferPackager In eu.RTMPPackageManagers
			luaEngine.AddPackager(rtmp.rtmpPackager)
		Next
		For Each ice As IcecastBufferPackager In eu.IcecastPackageManagers
			luaEngine.AddPackager(ice.icecastPackager)
		Next
	End Sub

	''' <summary>
	''' Takes a unit that goes (deleted or reloaded) and its packagers out of the Lua engine,
	''' before StopEncoderUnit drops its packagers.
	''' </summary>
	Public Sub UnregisterUnitFromLua(ByVal eu As EncoderUnit)
		If luaEngine Is Nothing Then Exit Sub
		luaEngine.RemoveEncoder(eu)
		If eu.HLSPackageManager IsNot Nothing Then luaEngine.RemovePackager(eu.HLSPackageManager)
		For Each rtmp As RtmpBufferPackager In eu.RTMPPackageManagers
			luaEngine.RemovePackager(rtmp.rtmpPackager)
		Next
		For Each ice As IcecastBufferPackager In eu.IcecastPackageManagers
			luaEngine.RemovePackager(ice.icecastPackager)
		Next
	End Sub

	''' <summary>
	''' The Lua scripts kept in the database ("luascripts", written by the settings page) go into
	''' the engine; a script the engine refuses is logged and left out.
	''' </summary>
	Public Sub LoadLuaScripts()
		For Each script As Global.LuaEngine.ScriptState In db.GetCollection(Of Global.LuaEngine.ScriptState)("luascripts").FindAll()
			Try
				luaEngine.AddScript(script)
			Catch ex As Exception
				logger.Error("Lua script " & script.Name & " (" & script.FunctionName & ") could not be loaded: " & ex.Message)
			End Try
		Next
	End Sub

	''' <summary>
	''' What a receiver with LoggingEnabled gets goes to its own log, logs\lua\receiver_Id.log.
	''' </summary>
	Private Sub LuaDataReceivedLog(ByVal sender As Object, ByVal e As Global.LuaEngine.LiveLogEventArgs)
		Try
			Dim rx As Global.LuaEngine.IDataChannelReceive = TryCast(sender, Global.LuaEngine.IDataChannelReceive)
			If rx Is Nothing OrElse Not rx.LoggingEnabled Then Exit Sub
			Dim rxlog As ILog = Nothing
			SyncLock luaReceiverLogs
				If Not luaReceiverLogs.TryGetValue(e.DataChannelId, rxlog) Then
					rxlog = LogManager.GetLogger("LuaReceiver_" & e.DataChannelId)
					CType(rxlog.Logger, log4net.Repository.Hierarchy.Logger).RemoveAllAppenders()
					Logger4net.AddAppender2(rxlog, Logger4net.CreateFileAppender("LuaReceiverAppender_" & e.DataChannelId, AppDomain.CurrentDomain.BaseDirectory & "\logs\lua\receiver_" & e.DataChannelId & ".log"))
					luaReceiverLogs(e.DataChannelId) = rxlog
				End If
			End SyncLock
			rxlog.Info(e.DataChannelName & " - " & e.Source & " - " & e.DataReceivedString)
		Catch ex As Exception
			logger.Error("Lua receiver log: " & ex.Message)
		End Try
	End Sub

End Class
