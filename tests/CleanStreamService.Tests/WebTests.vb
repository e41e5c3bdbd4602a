Imports System.IO
Imports System.Net
Imports System.Xml
Imports CleanStreamService
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Issue 10: the web UI over HTTP against the web server the service starts - login and
''' sessions, the main page and the unit routes (on a unit loaded behind the licence check), the
''' device catalog, the debug routes, and the settings page's posts across a restart.
''' </summary>
Public Class WebTests

    ''' <summary>
    ''' Starts the service with the global password "s3cret" and logs the built-in administrator
    ''' in through the login page; gives the web port and the session.
    ''' </summary>
    Private Shared Function StartAndLogin(svc As TestService, ByRef sid As String) As Integer
        ' The password is set in the settings file before StartService so the service reads it.
        Dim doc = WriteSettings(Sub(d) d.SelectSingleNode("/configuration/globalSettings/password").InnerText = "s3cret")
        svc.StartService()
        Dim port As Integer = CInt(Setting(doc, "webPort"))
        sid = Login(port, "admin", "s3cret")
        Return port
    End Function

    Private Shared Function Login(port As Integer, user As String, password As String) As String
        ' Form values are not escaped, which is fine for the plain names and passwords the tests
        ' pass.
        Dim answer = SendHttp(port, "POST", "/login.html", "username=" & user & "&password=" & password)
        ' Only a 302 redirect counts as a login; a 401 for wrong credentials gives Nothing.
        If answer.Status <> 302 Then Return Nothing
        Dim cookie As String = answer.Headers("Set-Cookie")
        ' The session is the value between "JSESSIONID=" and the first ";", e.g. "JSESSIONID=abc;
        ' Path=/" has ";" at 14, so 3 characters from 11 give "abc".
        Return cookie.Substring("JSESSIONID=".Length, cookie.IndexOf(";") - "JSESSIONID=".Length)
    End Function

    ''' <summary>
    ''' The RTP unit "Studio" (player 1, an HLS packager, the processor on when asked) loaded behind
    ''' the licence check through LoadPlayerSettings, as SaveSettings writes it.
    ''' </summary>
    Private Shared Function LoadStudio(svc As TestService, Optional processor As Boolean = False, Optional mixMode As String = "None") As EncoderUnit
        ' processor is joined as "True" or "False", and a fresh UDP port keeps the unit's input
        ' apart from other tests.
        Return LoadUnits(svc, "<EncoderUnit><FriendlyName>Studio</FriendlyName><AudioInputMode>RTP</AudioInputMode>" &
            "<AudioInput><Type>RTP</Type><ChannelMixMode>" & mixMode & "</ChannelMixMode><BindAddress>127.0.0.1</BindAddress><MulticastAddress>239.192.0.32</MulticastAddress><MulticastPort>" & FreeUdpPort() & "</MulticastPort></AudioInput>" &
            "<Settings><PlayerID>1</PlayerID><AudioDelay>0</AudioDelay><Processing><Enabled>" & processor & "</Enabled><Licence></Licence><Bypass>False</Bypass></Processing></Settings>" &
            "<hlsPackageManager><Name>Studio</Name><Id>1001</Id></hlsPackageManager></EncoderUnit>").Single()
    End Function

    ''' <summary>The unit node of Settings.xml as saved.</summary>
    Private Shared Function SavedUnit() As XmlNode
        Dim saved As New XmlDocument()
        ' Reading the file from disk checks what was persisted, not the unit in memory.
        saved.Load(SettingsPath)
        ' Nothing when no unit is saved, as after a delete.
        Return saved.SelectSingleNode("//Cleanstream/EncoderUnit")
    End Function

    <Fact>
    Public Sub LoginGetsTheMainPageAndLogoutEndsTheSession()
        Dim svc As New TestService()
        Dim sid As String = Nothing
        Dim port = StartAndLogin(svc, sid)
        Try
            Assert.NotNull(sid)
            Dim main = SendHttp(port, "GET", "/", sessionId:=sid)
            Assert.Equal(200, main.Status)
            ' The page body proves the session cookie was accepted.
            Assert.Contains("Encoder units", main.Body)

            ' A wrong password and an unknown user are both refused with 401.
            Assert.Equal(401, SendHttp(port, "POST", "/login.html", "username=admin&password=wrong").Status)
            Assert.Equal(401, SendHttp(port, "POST", "/login.html", "username=nobody&password=s3cret").Status)
            Dim anonymous = SendHttp(port, "GET", "/")
            ' A page request without a session is redirected to the login page, while the API
            ' route below answers 401.
            Assert.Equal(302, anonymous.Status)
            Assert.EndsWith("/login.html", anonymous.Headers("Location"))
            Assert.Equal(401, SendHttp(port, "GET", "/encoders").Status)
            Assert.Equal(401, SendHttp(port, "GET", "/settings", sessionId:="not-a-session").Status)
            ' A session is written straight into the database with an expiry one minute past, in
            ' round-trip "o" format, to show that expired sessions are refused.
            svc.db.GetCollection(Of RPCookie)("cookies").Insert(New RPCookie With {.Username = "admin", .SessionID = "old-" & sid, .Expirey = Date.Now.AddMinutes(-1).ToString("o")})
            Assert.Equal(401, SendHttp(port, "GET", "/settings", sessionId:="old-" & sid).Status)

            Dim logout = SendHttp(port, "GET", "/logout", sessionId:=sid)
            Assert.Equal(302, logout.Status)
            ' Logout sends the cookie back with an empty value.
            Assert.StartsWith("JSESSIONID=;", logout.Headers("Set-Cookie"))
            ' The old session no longer works after logout.
            Assert.Equal(401, SendHttp(port, "GET", "/settings", sessionId:=sid).Status)
        Finally
            svc.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub EmptyGlobalPasswordLetsNobodyIn()
        ' The settings are written unchanged, so the global password stays empty.
        Dim doc = WriteSettings()
        Dim svc As New TestService()
        svc.StartService()
        Try
            ' The empty password is refused, so Login returns Nothing.
            Assert.Null(Login(CInt(Setting(doc, "webPort")), "admin", ""))
        Finally
            svc.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub MainPageCardAddAndUnitRoutesSaveSettings()
        Dim svc As New TestService()
        Dim sid As String = Nothing
        Dim port = StartAndLogin(svc, sid)
        Try
            ' The unit is loaded after login; its guid identifies it in every route below.
            Dim eu = LoadStudio(svc)
            Dim guid As String = eu.EncoderUnitGuid.ToString
            Dim cards = SendHttp(port, "GET", "/playerstring", sessionId:=sid)
            Assert.Contains("data-guid=""" & guid & """", cards.Body)
            Assert.Contains("Studio", cards.Body)
            ' The refusing licence adds no unit.
            Assert.Equal("400 Licence count exceeded", SendHttp(port, "GET", "/add", sessionId:=sid).ToString)
            Assert.Single(svc.EncoderUnits)

            Dim rtpPort = FreeUdpPort()
            ' The body ends at "multicastport=" so the same text serves once with a port appended
            ' and once with the port missing.
            Dim update As String = "encoderGuid=" & guid & "&encoderName=Renamed&audioInputMode=RTP&bindaddress=127.0.0.1&multicastaddress=239.192.0.32&multicastport="
            Assert.Equal("200 Configuration updated", SendHttp(port, "POST", "/updateencoderinstance", update & rtpPort, sid).ToString)
            ' The change reaches the unit in memory; the next line checks the saved file.
            Assert.Equal("Renamed " & rtpPort, eu.EncoderUnitName & " " & eu.AudioInputSettings("multicastport"))
            Assert.Equal("Renamed " & rtpPort, SavedUnit()("FriendlyName").InnerText & " " & SavedUnit()("AudioInput")("MulticastPort").InnerText)
            Assert.Equal("400 RTP missing multicastport", SendHttp(port, "POST", "/updateencoderinstance", update, sid).ToString)
            ' The refused update leaves the port set before.
            Assert.Equal(rtpPort.ToString, eu.AudioInputSettings("multicastport"))

            ' An unknown guid gets 404 and deletes nothing.
            Assert.Equal(404, SendHttp(port, "POST", "/deleteencoderunit", "guid=" & System.Guid.NewGuid.ToString, sid).Status)
            Assert.Equal("200 Deleted", SendHttp(port, "POST", "/deleteencoderunit", "guid=" & guid, sid).ToString)
            Assert.Empty(svc.EncoderUnits)
            ' The unit is gone from the saved settings as well.
            Assert.Null(SavedUnit())
        Finally
            svc.StopService()
        End Try
    End Sub

    ' Issue 20 job 3: a loaded unit's mix mode shows in its audio configuration, and that
    ' configuration posted back keeps it.
    <Fact>
    Public Sub LoadedMixModeShowsAndSurvivesItsConfigurationPostedBack()
        Dim svc As New TestService()
        Dim sid As String = Nothing
        Dim port = StartAndLogin(svc, sid)
        Try
            Dim eu = LoadStudio(svc, mixMode:="MonoLeft")
            ' The route answers JSON whose audioConfig holds the unit's input settings.
            Dim config = JObject.Parse(SendHttp(port, "GET", "/audio/encoder/" & eu.EncoderUnitGuid.ToString, sessionId:=sid).Body)("audioConfig")
            Assert.Equal("MonoLeft", config("channelMixMode").ToString)
            ' The configuration is posted back unchanged as JSON rather than as a form.
            Dim update As New JObject(New JProperty("encoderGuid", eu.EncoderUnitGuid.ToString), New JProperty("audioConfig", config))
            Assert.Equal("200 Configuration updated", SendHttp(port, "POST", "/updateencoderinstance", update.ToString, sid).ToString)
            ' The mix mode survives the round trip as the unit's enum value.
            Assert.Equal(ccsAsio.ChannelMixMode.MonoLeft, eu.ChannelMixMode)
        Finally
            svc.StopService()
        End Try
    End Sub

    ' Issue 21 job 1: headless Chromium fills in and posts the settings page's group form and the
    ' main page's time-shift form.
    <Fact>
    Public Sub PageFormsListGroupsAndUnitsAndPostThem()
        Dim svc As New TestService()
        Dim sid As String = Nothing
        Dim port = StartAndLogin(svc, sid)
        Try
            Dim eu = LoadStudio(svc)
            ' The group is added over HTTP before the page is opened, so the page's form has it to
            ' list.
            Assert.Equal(200, SendHttp(port, "POST", "/addemailgroup", "name=ops&addresses=a@localhost", sid).Status)
            Dim groupSaved = Function()
                                 Dim saved As New XmlDocument()
                                 saved.Load(SettingsPath)
                                 Return saved.SelectSingleNode("//mailGroups/mailGroup[name='ops']") IsNot Nothing
                             End Function
            Assert.True(groupSaved())
            Using page As New BrowserPage("http://127.0.0.1:" & port, sid)
                page.Open("/settings.html")
                Dim groupForm = "document.querySelector('form[action=""/deleteemailgroup""]')"
                ' The form is filled in by the page's script, so the test waits until its first
                ' option reads "ops".
                Assert.True(WaitFor(Function() page.Eval(groupForm & ".guid.selectedOptions[0].textContent") = "ops"), "the group form lists the group")
                ' Submitting the form posts the delete for the selected group.
                page.Eval(groupForm & ".submit()")
                ' The service may still be writing the file after the post: one not whole yet is read again.
                Assert.True(WaitFor(Function()
                                        Try
                                            Return Not groupSaved()
                                        Catch ex As XmlException
                                            Return False
                                        End Try
                                    End Function), "the group is deleted")

                ' The main page lists the unit in its time-shift form.
                page.Open("/")
                Dim shiftForm = "document.querySelector('form[action=""/addtimeshiftedmanifest""]')"
                Assert.True(WaitFor(Function() page.Eval(shiftForm & ".encoderGuid.value") = eu.EncoderUnitGuid.ToString), "the time-shift form lists the unit")
                ' The form needs a name before it is submitted.
                page.Eval(shiftForm & ".name.value='late';" & shiftForm & ".submit()")
                ' On failure the assertion message shows the text the page displayed.
                Assert.True(WaitFor(Function() page.Eval("document.body.innerText") = "Time-shifted manifests are not licensed for this unit"), page.Eval("document.body.innerText"))
            End Using
        Finally
            svc.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub DeviceCatalogListsInterfacesAndEmptyWindowsDevices()
        Dim svc As New TestService()
        Dim sid As String = Nothing
        Dim port = StartAndLogin(svc, sid)
        Try
            Dim catalog = JObject.Parse(SendHttp(port, "GET", "/audio/devices?refresh=1", sessionId:=sid).Body)
            Assert.Equal("0.0.0.0", catalog("networkInterfaces")(0)("address").ToString)
            Assert.Empty(catalog("waveIn"))
            Assert.Empty(catalog("wasapiIn"))
            ' The form route with an empty encoderGuid still answers with the catalog.
            Dim legacy = JObject.Parse(SendHttp(port, "POST", "/getaudioinputconfig", "encoderGuid=", sid).Body)
            Assert.Equal("0.0.0.0", legacy("availableNetworkInterfaces")(0)("address").ToString)
            Assert.Empty(legacy("availableWaveInDevices"))
            ' An unknown unit's configuration gets 404.
            Assert.Equal(404, SendHttp(port, "GET", "/audio/encoder/" & System.Guid.NewGuid.ToString, sessionId:=sid).Status)
        Finally
            svc.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub ProcessorHlsRtmpAndIcecastRoutesChangeTheUnitAndSettings()
        Dim svc As New TestService()
        Dim sid As String = Nothing
        Dim port = StartAndLogin(svc, sid)
        ' A unique folder for the HLS FILE output added below.
        Dim folder As String = Path.Combine(Path.GetTempPath(), "cs-web-" & System.Guid.NewGuid.ToString("N"))
        Try
            Dim eu = LoadStudio(svc, processor:=True)
            ' Each post sends the unit's guid first and returns status and body, e.g. "200 Added".
            Dim post = Function(route As String, form As String) SendHttp(port, "POST", route, "encoderGuid=" & eu.EncoderUnitGuid.ToString & "&" & form, sid).ToString
            ' Issue 32 find 2: the processor's web interface answers this machine only.
            Assert.Equal("127.0.0.1/32", eu.StereoTool.stereotool.GetParameter(Of String)(4121, 0))

            ' Processor: bypassed, then off; on again exceeds the licence's processor count.
            Assert.Equal("200 ", post("/bypassprocessor", "bypass=true"))
            ' The bypass flag is kept as the string "True", both on the unit and in the file.
            Assert.Equal("True", eu.ProcessorBypassed)
            Assert.Equal("True", SavedUnit().SelectSingleNode("Settings/Processing/Bypass").InnerText)
            Assert.Equal("200 ", post("/enabledprocessor", "enabled=false"))
            Assert.False(eu.ProcessorEnabled)
            Assert.Equal("False", SavedUnit().SelectSingleNode("Settings/Processing/Enabled").InnerText)
            ' Turning the processor on again is refused against the licence.
            Assert.Equal("400 Processor licence count exceeded", post("/enabledprocessor", "enabled=true"))

            ' HLS: a folder output added, then renamed and disabled; an MP3 encoder added, then removed.
            Assert.Equal("200 Added", post("/addhlsoutputinstance", "type=FILE&name=folder&directory=" & Uri.EscapeDataString(folder)))
            Dim output = eu.HLSPackageManager.Outputs.Single()
            ' The output is addressed by the id the packager gave it.
            Assert.Equal("200 Updated", post("/updatehlsoutputinstance", "id=" & output.Id & "&name=renamed&enabled=false"))
            Dim saved = SavedUnit().SelectSingleNode("hlsPackageManager/Outputs/Output")
            ' Type and Directory are unchanged; only the name and the enabled flag changed.
            Assert.Equal("FILE " & folder & " renamed False", saved("Type").InnerText & " " & saved("Directory").InnerText & " " & saved("FriendlyName").InnerText & " " & saved("Enabled").InnerText)
            Assert.Equal("200 ", post("/updateHLSEncoderState", "profile=MP3&bitrate=128000&enabled=true"))
            ' The first two child nodes of the saved Encoder are taken as its profile and bitrate,
            ' in that order.
            Assert.Equal("MP3 128000", String.Join(" ", SavedUnit().SelectSingleNode("hlsPackageManager/Encoders/Encoder").ChildNodes.Cast(Of XmlNode).Take(2).Select(Function(n) n.InnerText)))
            Assert.Equal("200 ", post("/updateHLSEncoderState", "profile=MP3&bitrate=128000&enabled=false"))
            ' Posting enabled=false removes the encoder rather than marking it off.
            Assert.Empty(eu.HLSPackageManager.Encoders)
            Assert.Null(SavedUnit().SelectSingleNode("hlsPackageManager/Encoders/Encoder"))
            ' Issue 32 find 14: a WebDAV output writes into its directory.
            Assert.Equal("200 Added", post("/addhlsoutputinstance", "type=WEBDAV&name=dav&directory=studio/&baseaddress=" & Uri.EscapeDataString("http://127.0.0.1:1/dav/")))
            Assert.Equal("http://127.0.0.1:1/dav/studio/", SavedUnit().SelectSingleNode("hlsPackageManager/Outputs/Output[Type='WEBDAV']/BaseAddress").InnerText)

            ' RTMP and Icecast: a packager gets an output and a new bitrate, then goes.
            For Each kind In {"rtmp", "icecast"}
                ' The route creates a packager when no id is given and answers "200 " followed by
                ' its id.
                Dim created = post("/update" & kind & "encoderinstance", "name=" & kind & "&bitrate=64000")
                Assert.StartsWith("200 ", created)
                ' Substring(4) strips "200 ", leaving the id.
                Dim id As String = created.Substring(4)
                Assert.Equal("200 Updated", post("/update" & kind & "outputinstance", "packagerId=" & id & "&name=out&host=127.0.0.1&port=" & FreePort()))
                ' Posting with that id updates the same packager and returns its id.
                Assert.Equal("200 " & id, post("/update" & kind & "encoderinstance", "id=" & id & "&bitrate=96000"))
                ' The path is built from kind, e.g. "rtmpPackageManagers/rtmpPackageManager".
                Dim node = SavedUnit().SelectSingleNode(kind & "PackageManagers/" & kind & "PackageManager")
                Assert.Equal(kind & " 96000 out 127.0.0.1", node("Name").InnerText & " " & node("Bitrate").InnerText & " " & node.SelectSingleNode("Outputs/Output/Name").InnerText & " " & node.SelectSingleNode("Outputs/Output/Host").InnerText)
                Assert.Equal("200 Deleted", post("/delete" & kind & "instance", "id=" & id))
                Assert.Equal(0, If(kind = "rtmp", eu.RTMPPackageManagers.Count, eu.IcecastPackageManagers.Count))
                Assert.Null(SavedUnit().SelectSingleNode(kind & "PackageManagers/" & kind & "PackageManager"))
            Next
        Finally
            ' The service is stopped first so it no longer writes into the folder or the processor
            ' file.
            svc.StopService()
            If Directory.Exists(folder) Then Directory.Delete(folder, True)
            ' The processor keeps its state there for player 1.
            File.Delete(Path.Combine(BaseDir, "PresetEncoder_1.sts"))
        End Try
    End Sub

    <Fact>
    Public Sub DebugRoutesAnswerJson()
        Dim svc As New TestService()
        Dim sid As String = Nothing
        Dim port = StartAndLogin(svc, sid)
        Try
            ' No unit is loaded in this test, so the encoder list is empty.
            Assert.Empty(JObject.Parse(SendHttp(port, "GET", "/debug/encoder", sessionId:=sid).Body)("encoders"))
            Assert.NotNull(JObject.Parse(SendHttp(port, "GET", "/debug/audio", sessionId:=sid).Body)("networkInterfaces"))
            Dim dump = SendHttp(port, "GET", "/debug", sessionId:=sid)
            Assert.Contains("attachment", dump.Headers("Content-Disposition"))
            ' The dump is a JSON array; one of its objects carries webSocketPort.
            Assert.Contains(JArray.Parse(dump.Body), Function(t) t("webSocketPort") IsNot Nothing)
            ' An unknown unit id gets 404.
            Assert.Equal(404, SendHttp(port, "GET", "/debug/encoder?id=" & System.Guid.NewGuid.ToString, sessionId:=sid).Status)
        Finally
            svc.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub SettingsPagePostsSurviveARestart()
        Dim svc As New TestService()
        Dim sid As String = Nothing
        Dim port = StartAndLogin(svc, sid)
        Dim udpPort As Integer = FreePort()
        Try
            ' Only administrators change settings.
            svc.db.GetCollection(Of csuser)("users").Insert(New csuser With {.Username = "op", .Password = "pw"})
            ' That user's session is valid but gets 403 on the settings post.
            Assert.Equal(403, SendHttp(port, "POST", "/saveglobalsettings", "defaultEncodingRate=96", Login(port, "op", "pw")).Status)

            Assert.Equal(200, SendHttp(port, "POST", "/saveglobalsettings", "defaultEncodingRate=96", sid).Status)
            Assert.Equal(200, SendHttp(port, "POST", "/addemailgroup", "name=ops&addresses=a@localhost,b@localhost", sid).Status)
            Assert.Equal(200, SendHttp(port, "POST", "/addluareceiver", "type=udp&name=cues&port=" & udpPort, sid).Status)
            Assert.Equal(200, SendHttp(port, "POST", "/addluareceiver", "type=eventTimer&name=hourly&time=01:00:00", sid).Status)
        Finally
            svc.StopService()
        End Try

        ' A second service reads the settings the first one saved, and the test expects it on the
        ' same web port.
        Dim restarted As New TestService()
        restarted.StartService()
        Try
            ' The earlier session belonged to the stopped service, so the test logs in again.
            Dim settings = SendHttp(port, "GET", "/settings", sessionId:=Login(port, "admin", "s3cret")).Body
            ' The settings answer is an array of objects, each found by the key it carries.
            Dim items = JArray.Parse(settings).Children()
            Assert.Equal(96, CInt(items.First(Function(t) t("defaultEncodingRate") IsNot Nothing)("defaultEncodingRate")))
            Assert.Equal("ops", items.First(Function(t) t("emailGroups") IsNot Nothing)("emailGroups")(0)("Name").ToString)
            ' The receivers are parsed again from their string form.
            Dim receivers = JArray.Parse(items.First(Function(t) t("luaDataReceivers") IsNot Nothing)("luaDataReceivers").ToString)
            Assert.Contains(receivers, Function(r) r("Name").ToString = "cues" AndAlso CInt(r("Port")) = udpPort)
            ' An eventTimer receiver comes back named with "EventTimer: " in front of the name
            ' given.
            Assert.Contains(receivers, Function(r) r("Name").ToString = "EventTimer: hourly" AndAlso r("Time").ToString = "01:00:00")
        Finally
            restarted.StopService()
        End Try
    End Sub
End Class
