Imports System.IO
Imports System.Net
Imports System.Xml
Imports CleanStreamService
Imports Xunit

''' <summary>
''' Issue 5: the service starts from Settings.xml, stops and restarts; its settings round-trip;
''' the licence caps the units; the scheduler purges old logs.
''' </summary>
Public Class ServiceStartTests

    ''' <summary>
    ''' ReadWrite and Delete sharing lets the test read the log while the running service still
    ''' holds it open for writing.
    ''' </summary>
    Private Shared Function ReadLog() As String
        Using fs As New FileStream(Path.Combine(BaseDir, "logs", "cleanstream.log"), FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            Using reader As New StreamReader(fs)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Runs the real executable as a daemon and checks that it listens on the web, HLS and TCP
    ''' control ports, writes its start line, and that SIGTERM frees the ports and ends the process.
    ''' </summary>
    <Fact>
    Public Sub MonoServiceStartsListensAndStopsOnSigterm()
        Dim doc = WriteSettings()
        Dim ports() As Integer = {CInt(Setting(doc, "webPort")), CInt(Setting(doc, "HLSwebPort")), CInt(Setting(doc, "tcpControl"))}
        ' A unique lock file per run, so the pid read below belongs to this run only.
        Dim lockFile As String = Path.Combine(Path.GetTempPath(), "cleanstream-test-" & Guid.NewGuid.ToString("N") & ".lock")
        ' The start command of the README, from the build output.
        Dim info As New ProcessStartInfo("mono-service", "-l:" & lockFile & " -d:" & BaseDir & " -m:CleanStream CleanStreamService.exe") With {
            .WorkingDirectory = BaseDir, .UseShellExecute = False}
        ' Makes Mono tolerate differences in path case and separators.
        info.EnvironmentVariables("MONO_IOMAP") = "all"
        Using starter = Process.Start(info)
            ' The starter process is expected to end within 30 s while the daemon runs on, so the
            ' pid comes from the lock file and not from this process.
            Assert.True(starter.WaitForExit(30000))
        End Using
        Assert.True(WaitFor(Function() File.Exists(lockFile) AndAlso File.ReadAllText(lockFile).Trim <> ""), "mono-service writes its pid")
        Dim pid As Integer = CInt(File.ReadAllText(lockFile).Trim)
        Try
            Assert.True(WaitFor(Function() ports.All(Function(p) Listens(p)), 20000), "web, HLS and TCP control servers listen")
            Assert.True(WaitFor(Function() ReadLog().Contains("CleanStream started")))
        Finally
            ' Sent in Finally, so the daemon is stopped even when an assertion above fails.
            Using kill = Process.Start("kill", "-TERM " & pid)
                kill.WaitForExit(5000)
            End Using
        End Try
        Assert.True(WaitFor(Function() Not ports.Any(Function(p) Listens(p))), "nothing listens after SIGTERM")
        Assert.True(WaitFor(Function() Not Process.GetProcesses().Any(Function(x) x.Id = pid), 15000), "the service process ends")
    End Sub

    <Fact>
    Public Sub RestartBringsEverythingBack()
        Dim doc = WriteSettings()
        Dim ports() As Integer = {CInt(Setting(doc, "webPort")), CInt(Setting(doc, "HLSwebPort")), CInt(Setting(doc, "tcpControl"))}
        Dim svc As New TestService()
        svc.StartService()
        Try
            Dim firstWeb = svc.http
            svc.RestartThread()
            ' A different web server object shows that the restart rebuilt the servers rather than
            ' keeping the old ones.
            Assert.NotSame(firstWeb, svc.http)
            Assert.True(WaitFor(Function() ports.All(Function(p) Listens(p))), "all listen again after a restart")
        Finally
            svc.StopService()
        End Try
        Assert.True(WaitFor(Function() Not ports.Any(Function(p) Listens(p))), "nothing listens after the second stop")
    End Sub

    ''' <summary>
    ''' Sets leaf values and three list sections, starts the service, saves, and expects
    ''' Settings.xml to read back the same.
    ''' </summary>
    <Fact>
    Public Sub GlobalSettingsComeBackFromSaveSettings()
        Dim doc = WriteSettings(Sub(d)
                                    Dim g = d.SelectSingleNode("/configuration/globalSettings")
                                    g.SelectSingleNode("sortingMode").InnerText = "2"
                                    g.SelectSingleNode("keepsLogsForDays").InnerText = "7"
                                    g.SelectSingleNode("defaultEncodingRate").InnerText = "64"
                                    g.SelectSingleNode("mailServer").InnerText = "127.0.0.1"
                                    g.SelectSingleNode("mailPort").InnerText = "2525"
                                    g.SelectSingleNode("mailAuth").InnerText = "True"
                                    g.SelectSingleNode("mailUser").InnerText = "user"
                                    g.SelectSingleNode("mailFrom").InnerText = "cs@localhost"
                                    g.SelectSingleNode("password").InnerText = "secret"
                                    g.SelectSingleNode("mailSendAudio").InnerText = "True"
                                    g.SelectSingleNode("webTheme").InnerText = "1"
                                    g.SelectSingleNode("webApiLogging").InnerText = "True"
                                    g.SelectSingleNode("syslogRemotePort").InnerText = "1514"
                                    g.SelectSingleNode("mailGroups").InnerXml = "<mailGroup><name>ops</name><guid>6f1c1a52-0000-4000-8000-000000000001</guid><addresss><address>a@localhost</address><address>b@localhost</address></addresss></mailGroup>"
                                    g.SelectSingleNode("UDPReceivers").InnerXml = "<UDPReceiver><LoggingEnabled>True</LoggingEnabled><Enabled>True</Enabled><Name>Now playing</Name><Id>3</Id><Port>" & FreePort() & "</Port></UDPReceiver>"
                                    g.SelectSingleNode("EventTimers").InnerXml = "<EventTimer><Time>00:05:00</Time><Enabled>False</Enabled><LoggingEnabled>False</LoggingEnabled><Name>Hourly</Name><Id>4</Id></EventTimer>"
                                End Sub)
        Dim svc As New TestService()
        svc.StartService()
        Try
            ' Writes the loaded settings back to SettingsPath. They are compared once the service
            ' has stopped.
            svc.SaveSettings()
        Finally
            svc.StopService()
        End Try

        Dim saved As New XmlDocument()
        saved.Load(SettingsPath)
        For Each node As XmlNode In doc.SelectSingleNode("/configuration/globalSettings").ChildNodes
            ' Elements with child elements are skipped here. The sections are compared whole
            ' below.
            If node.NodeType <> XmlNodeType.Element OrElse node.SelectNodes("*").Count > 0 Then Continue For
            Assert.Equal(node.Name & "=" & node.InnerText, node.Name & "=" & Setting(saved, node.Name))
        Next
        For Each section As String In {"mailGroups", "UDPReceivers", "EventTimers"}
            ' OuterXml has to match exactly, so the order of elements and children must also
            ' survive the save.
            Assert.Equal(doc.SelectSingleNode("//" & section).OuterXml, saved.SelectSingleNode("//" & section).OuterXml)
        Next
    End Sub

    <Fact>
    Public Sub RefusingLicenceLoadsAndAddsNoUnit()
        Dim doc = WriteSettings(Sub(d)
                                    d.SelectSingleNode("/configuration/Cleanstream").InnerXml =
                                        "<EncoderUnit><FriendlyName>Studio</FriendlyName><asioDriverName /><WaveinDeviceID /><AudioInputMode>RTP</AudioInputMode>" &
                                        "<AudioInput><FriendlyName>Studio</FriendlyName><Type>RTP</Type><BindAddress>127.0.0.1</BindAddress><MulticastAddress>239.192.0.32</MulticastAddress><MulticastPort>5004</MulticastPort></AudioInput>" &
                                        "<WaveoutDeviceID /><Settings><PlayerID>1</PlayerID><AudioDelay>0</AudioDelay></Settings></EncoderUnit>"
                                End Sub)
        Dim web As Integer = CInt(Setting(doc, "webPort"))
        Dim svc As New TestService()
        svc.StartService()
        Try
            ' The unit loader thread has to finish, so the empty list below is final and not just
            ' early.
            Assert.True(WaitFor(Function() Not svc.EncoderUnitThread.IsAlive), "LoadSettings ends")
            Assert.Empty(svc.EncoderUnits)

            ' An admin user and its cookie go straight into the database, so that sid works as a
            ' logged-in session.
            Dim sid As String = Guid.NewGuid.ToString("N")
            svc.db.GetCollection(Of csuser)("users").Insert(New csuser With {.Username = "admin-" & sid, .isAdmin = True})
            svc.db.GetCollection(Of RPCookie)("cookies").Insert(New RPCookie With {.Username = "admin-" & sid, .SessionID = sid})
            Assert.Equal("401 Not logged in", SendHttp(web, "GET", "/add").ToString())
            ' With a valid session the refusal comes from the licence cap and not from the login
            ' check.
            Assert.Equal("400 Licence count exceeded", SendHttp(web, "GET", "/add", sessionId:=sid).ToString())
            Assert.Empty(svc.EncoderUnits)

            ' Nothing loaded, so there is nothing to delete or reload.
            svc.DeletePlayer(Guid.NewGuid.ToString)
            Assert.False(svc.ReloadPlayer(Guid.NewGuid.ToString))
            ' The refused unit is still in Settings.xml: refusing it does not delete it from the
            ' file.
            Assert.Equal(1, LoadedSettings().SelectNodes("//Cleanstream/EncoderUnit").Count)
        Finally
            svc.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub SchedulerPurgesLogsOlderThanKeepsLogsForDays()
        ' With a 30-day limit, the files below set 31 and 29 days back fall on either side of it.
        WriteSettings(Sub(d) d.SelectSingleNode("/configuration/globalSettings/keepsLogsForDays").InnerText = "30")
        Dim folder As String = Path.Combine(BaseDir, "logs", "purgetest")
        Directory.CreateDirectory(folder)
        Dim oldLog As String = Path.Combine(folder, "old.log")
        Dim newLog As String = Path.Combine(folder, "new.log")
        File.WriteAllText(oldLog, "old")
        File.WriteAllText(newLog, "new")
        File.SetLastWriteTime(oldLog, DateTime.Now.AddDays(-31))
        File.SetLastWriteTime(newLog, DateTime.Now.AddDays(-29))
        Dim svc As New TestService()
        svc.StartService()
        Try
            Assert.True(WaitFor(Function() Not File.Exists(oldLog)), "the old log is purged")
            Assert.True(File.Exists(newLog))
            ' GetTriggers returns a task, so Result waits for it. The purge has to be registered
            ' as a trigger named LogPurge.
            Assert.Contains("LogPurge", svc.ScheduleEngine.GetTriggers().Result)
        Finally
            svc.StopService()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the file from disk, so it shows what the service left there and not what the test
    ''' wrote.
    ''' </summary>
    Private Shared Function LoadedSettings() As XmlDocument
        Dim doc As New XmlDocument()
        doc.Load(SettingsPath)
        Return doc
    End Function
End Class
