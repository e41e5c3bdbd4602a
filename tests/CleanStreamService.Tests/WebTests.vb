Imports System.IO
Imports System.Net
Imports System.Xml
Imports CleanStreamService
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Issue 10: the web UI over HTTP against the web server the service starts - login and
''' sessions, the main page and the unit routes (behind the refusing licence), the device
''' catalog, the debug routes, and the settings page's posts across a restart.
''' </summary>
Public Class WebTests

    Private Class Answer
        Public Status As Integer
        Public Body As String
        Public Headers As WebHeaderCollection
    End Class

    ''' <summary>
    ''' One request, redirects not followed; sessionId goes as the JSESSIONID cookie, a body as a
    ''' form.
    ''' </summary>
    Private Shared Function Send(port As Integer, method As String, path As String, Optional body As String = Nothing, Optional sessionId As String = Nothing) As Answer
        Dim req = CType(WebRequest.Create("http://127.0.0.1:" & port & path), HttpWebRequest)
        req.Method = method
        req.Timeout = 10000
        req.KeepAlive = False
        req.AllowAutoRedirect = False
        If sessionId IsNot Nothing Then req.Headers.Add("Cookie", "JSESSIONID=" & sessionId)
        If body IsNot Nothing Then
            req.ContentType = "application/x-www-form-urlencoded"
            Dim bytes = Text.Encoding.UTF8.GetBytes(body)
            req.ContentLength = bytes.Length
            Using s = req.GetRequestStream()
                s.Write(bytes, 0, bytes.Length)
            End Using
        End If
        Dim res As HttpWebResponse
        Try
            res = CType(req.GetResponse(), HttpWebResponse)
        Catch ex As WebException When ex.Response IsNot Nothing
            res = CType(ex.Response, HttpWebResponse)
        End Try
        Using res
            Using reader As New StreamReader(res.GetResponseStream())
                Return New Answer With {.Status = CInt(res.StatusCode), .Body = reader.ReadToEnd(), .Headers = res.Headers}
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Starts the service with the global password "s3cret" (and change) and logs the built-in
    ''' administrator in through the login page; gives the web port and the session.
    ''' </summary>
    Private Shared Function StartAndLogin(svc As TestService, ByRef sid As String, Optional change As Action(Of XmlDocument) = Nothing) As Integer
        Dim doc = WriteSettings(Sub(d)
                                    d.SelectSingleNode("/configuration/globalSettings/password").InnerText = "s3cret"
                                    If change IsNot Nothing Then change(d)
                                End Sub)
        svc.StartService()
        Dim port As Integer = CInt(Setting(doc, "webPort"))
        sid = Login(port, "admin", "s3cret")
        Return port
    End Function

    Private Shared Function Login(port As Integer, user As String, password As String) As String
        Dim answer = Send(port, "POST", "/login.html", "username=" & user & "&password=" & password)
        If answer.Status <> 302 Then Return Nothing
        Dim cookie As String = answer.Headers("Set-Cookie")
        Return cookie.Substring("JSESSIONID=".Length, cookie.IndexOf(";") - "JSESSIONID=".Length)
    End Function

    Private Shared Function UnitSettings() As Action(Of XmlDocument)
        Return Sub(d) d.SelectSingleNode("/configuration/Cleanstream").InnerXml =
            "<EncoderUnit><FriendlyName>Studio</FriendlyName><AudioInputMode>RTP</AudioInputMode>" &
            "<AudioInput><Type>RTP</Type><BindAddress>127.0.0.1</BindAddress><MulticastAddress>239.192.0.32</MulticastAddress><MulticastPort>5004</MulticastPort></AudioInput>" &
            "<Settings><PlayerID>1</PlayerID><AudioDelay>0</AudioDelay></Settings></EncoderUnit>"
    End Function

    <Fact>
    Public Sub LoginGetsTheMainPageAndLogoutEndsTheSession()
        Dim svc As New TestService()
        Dim sid As String = Nothing
        Dim port = StartAndLogin(svc, sid)
        Try
            Assert.NotNull(sid)
            Dim main = Send(port, "GET", "/", sessionId:=sid)
            Assert.Equal(200, main.Status)
            Assert.Contains("Encoder units", main.Body)

            Assert.Equal(401, Send(port, "POST", "/login.html", "username=admin&password=wrong").Status)
            Assert.Equal(401, Send(port, "POST", "/login.html", "username=nobody&password=s3cret").Status)
            Dim anonymous = Send(port, "GET", "/")
            Assert.Equal(302, anonymous.Status)
            Assert.EndsWith("/login.html", anonymous.Headers("Location"))
            Assert.Equal(401, Send(port, "GET", "/encoders").Status)
            Assert.Equal(401, Send(port, "GET", "/settings", sessionId:="not-a-session").Status)
            svc.db.GetCollection(Of RPCookie)("cookies").Insert(New RPCookie With {.Username = "admin", .SessionID = "old-" & sid, .Expirey = Date.Now.AddMinutes(-1).ToString("o")})
            Assert.Equal(401, Send(port, "GET", "/settings", sessionId:="old-" & sid).Status)

            Dim logout = Send(port, "GET", "/logout", sessionId:=sid)
            Assert.Equal(302, logout.Status)
            Assert.StartsWith("JSESSIONID=;", logout.Headers("Set-Cookie"))
            Assert.Equal(401, Send(port, "GET", "/settings", sessionId:=sid).Status)
        Finally
            svc.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub EmptyGlobalPasswordLetsNobodyIn()
        Dim doc = WriteSettings()
        Dim svc As New TestService()
        svc.StartService()
        Try
            Assert.Null(Login(CInt(Setting(doc, "webPort")), "admin", ""))
        Finally
            svc.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub MainPageAddAndUnitRoutesBehindTheRefusingLicence()
        Dim svc As New TestService()
        Dim sid As String = Nothing
        Dim port = StartAndLogin(svc, sid, UnitSettings())
        Try
            Assert.True(WaitFor(Function() Not svc.EncoderUnitThread.IsAlive), "LoadSettings ends")
            ' The refusing licence loads no unit, so the page has no card and /add adds none.
            Assert.Empty(svc.EncoderUnits)
            Assert.Equal(200, Send(port, "GET", "/playerstring", sessionId:=sid).Status)
            Dim add = Send(port, "GET", "/add", sessionId:=sid)
            Assert.Equal("400 Licence count exceeded", add.Status & " " & add.Body)
            Dim guid As String = System.Guid.NewGuid.ToString
            Assert.Equal(404, Send(port, "POST", "/deleteencoderunit", "guid=" & guid, sid).Status)
            Assert.Equal(404, Send(port, "POST", "/updateencoderinstance", "encoderGuid=" & guid & "&audioInputMode=RTP&bindaddress=127.0.0.1", sid).Status)
            Assert.Empty(svc.EncoderUnits)
            Dim saved As New XmlDocument()
            saved.Load(SettingsPath)
            Assert.Equal("Studio", saved.SelectSingleNode("//Cleanstream/EncoderUnit/FriendlyName").InnerText)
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
            Dim catalog = JObject.Parse(Send(port, "GET", "/audio/devices?refresh=1", sessionId:=sid).Body)
            Assert.Equal("0.0.0.0", catalog("networkInterfaces")(0)("address").ToString)
            Assert.Empty(catalog("waveIn"))
            Assert.Empty(catalog("wasapiIn"))
            Dim legacy = JObject.Parse(Send(port, "POST", "/getaudioinputconfig", "encoderGuid=", sid).Body)
            Assert.Equal("0.0.0.0", legacy("availableNetworkInterfaces")(0)("address").ToString)
            Assert.Empty(legacy("availableWaveInDevices"))
            Assert.Equal(404, Send(port, "GET", "/audio/encoder/" & System.Guid.NewGuid.ToString, sessionId:=sid).Status)
        Finally
            svc.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub OutputAndProcessorRoutesFindNoUnitBehindTheRefusingLicence()
        Dim svc As New TestService()
        Dim sid As String = Nothing
        Dim port = StartAndLogin(svc, sid, UnitSettings())
        Try
            Assert.True(WaitFor(Function() Not svc.EncoderUnitThread.IsAlive), "LoadSettings ends")
            Dim before As String = File.ReadAllText(SettingsPath)
            Dim guid As String = System.Guid.NewGuid.ToString
            For Each route In {"/enabledprocessor", "/bypassprocessor", "/addhlsoutputinstance", "/updatehlsoutputinstance", "/updateHLSEncoderState",
                               "/updatertmpencoderinstance", "/updatertmpoutputinstance", "/deletertmpinstance",
                               "/updateicecastencoderinstance", "/updateicecastoutputinstance", "/deleteicecastinstance"}
                Dim answer = Send(port, "POST", route, "encoderGuid=" & guid & "&type=FILE&enabled=true", sid)
                Assert.Equal(route & " 404 Encoder not found", route & " " & answer.Status & " " & answer.Body)
            Next
            Assert.Equal(before, File.ReadAllText(SettingsPath))
        Finally
            svc.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub DebugRoutesAnswerJson()
        Dim svc As New TestService()
        Dim sid As String = Nothing
        Dim port = StartAndLogin(svc, sid)
        Try
            Assert.Empty(JObject.Parse(Send(port, "GET", "/debug/encoder", sessionId:=sid).Body)("encoders"))
            Assert.NotNull(JObject.Parse(Send(port, "GET", "/debug/audio", sessionId:=sid).Body)("networkInterfaces"))
            Dim dump = Send(port, "GET", "/debug", sessionId:=sid)
            Assert.Contains("attachment", dump.Headers("Content-Disposition"))
            Assert.Contains(JArray.Parse(dump.Body), Function(t) t("webSocketPort") IsNot Nothing)
            Assert.Equal(404, Send(port, "GET", "/debug/encoder?id=" & System.Guid.NewGuid.ToString, sessionId:=sid).Status)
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
            Assert.Equal(403, Send(port, "POST", "/saveglobalsettings", "defaultEncodingRate=96", Login(port, "op", "pw")).Status)

            Assert.Equal(200, Send(port, "POST", "/saveglobalsettings", "defaultEncodingRate=96", sid).Status)
            Assert.Equal(200, Send(port, "POST", "/addemailgroup", "name=ops&addresses=a@localhost,b@localhost", sid).Status)
            Assert.Equal(200, Send(port, "POST", "/addluareceiver", "type=udp&name=cues&port=" & udpPort, sid).Status)
        Finally
            svc.StopService()
        End Try

        Dim restarted As New TestService()
        restarted.StartService()
        Try
            Dim settings = Send(port, "GET", "/settings", sessionId:=Login(port, "admin", "s3cret")).Body
            Dim items = JArray.Parse(settings).Children()
            Assert.Equal(96, CInt(items.First(Function(t) t("defaultEncodingRate") IsNot Nothing)("defaultEncodingRate")))
            Assert.Equal("ops", items.First(Function(t) t("emailGroups") IsNot Nothing)("emailGroups")(0)("Name").ToString)
            Dim receivers = JArray.Parse(items.First(Function(t) t("luaDataReceivers") IsNot Nothing)("luaDataReceivers").ToString)
            Assert.Contains(receivers, Function(r) r("Name").ToString = "cues" AndAlso CInt(r("Port")) = udpPort)
        Finally
            restarted.StopService()
        End Try
    End Sub
End Class
