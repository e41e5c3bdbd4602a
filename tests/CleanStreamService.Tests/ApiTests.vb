Imports System.IO
Imports System.Net
Imports CleanStreamService
Imports Newtonsoft.Json.Linq
Imports Xunit

''' <summary>
''' Issue 12: the bearer-token REST API over HTTP against the web server the service starts -
''' client keys and tokens, the encoder and packager listings, metadata, packager control and
''' splices, and the OpenAPI description.
''' </summary>
Public Class ApiTests

    ''' <summary>
    ''' "status body" of one request; sessionId goes as the JSESSIONID cookie, token as the bearer.
    ''' </summary>
    Private Shared Function Send(port As Integer, method As String, path As String, Optional body As String = Nothing,
                                 Optional sessionId As String = Nothing, Optional token As String = Nothing) As String
        Return SendHttp(port, method, path, body, sessionId, token).ToString()
    End Function

    Private Shared Function Json(answer As String) As JToken
        ' Substring(4) drops the three-digit status and its space, so "200 {"Secret":…}" parses
        ' from "{"; call it only on an answer already known to hold a JSON body.
        Return JToken.Parse(answer.Substring(4))
    End Function

    ''' <summary>
    ''' Starts the service and logs an administrator in (a csuser and its session cookie).
    ''' </summary>
    Private Shared Function StartWithAdmin(svc As TestService, ByRef sid As String) As Integer
        ' Settings are written before StartService so the service comes up with them, and the web
        ' port is read back from the same document so the requests reach that server.
        Dim doc = WriteSettings()
        svc.StartService()
        sid = AdminSession(svc)
        Return CInt(Setting(doc, "webPort"))
    End Function

    ''' <summary>
    ''' A new client key with the given rights, created by the administrator, exchanged for a token.
    ''' </summary>
    Private Shared Function NewToken(web As Integer, sid As String, rights As String, Optional ByRef clientid As String = Nothing) As String
        ' The ByRef clientid is always overwritten and never read, so passing an existing id in
        ' still creates a new key; a random suffix keeps keys from clashing.
        clientid = "client-" & Guid.NewGuid.ToString("N")
        ' The rights are extra form fields, such as "read=true&write=true", and the request
        ' carries the administrator's session cookie.
        Dim created = Send(web, "POST", "/api/addclientkey", "clientid=" & clientid & "&" & rights, sid)
        Assert.StartsWith("200", created)
        Dim secret As String = Json(created)("Secret").ToString
        ' The secret is escaped so the form body keeps it intact whatever characters it holds.
        Dim answer = Send(web, "POST", "/api/token", "clientid=" & clientid & "&secret=" & Uri.EscapeDataString(secret))
        Assert.StartsWith("200", answer)
        Return Json(answer)("access_token").ToString
    End Function

    ''' <summary>
    ''' An RTP unit with an HLS packager (id 1001), loaded behind the licence check through
    ''' LoadPlayerSettings, which registers the packager with the Lua engine.
    ''' </summary>
    Private Shared Function LoadApiUnit(svc As TestService) As EncoderUnit
        ' A free port and a random packager name stop this unit from colliding with others, and
        ' Single fails the test unless exactly one unit is loaded.
        Return LoadUnits(svc, "<EncoderUnit><FriendlyName>ApiUnit</FriendlyName><AudioInputMode>RTP</AudioInputMode>" &
            "<AudioInput><Type>RTP</Type><BindAddress>127.0.0.1</BindAddress><MulticastAddress></MulticastAddress><MulticastPort>" & FreePort() & "</MulticastPort></AudioInput>" &
            "<Settings><PlayerID>1</PlayerID></Settings><hlsPackageManager><Name>api-" & Guid.NewGuid.ToString("N") & "</Name><Id>1001</Id>" &
            "<MediaSegmentDuration>1</MediaSegmentDuration></hlsPackageManager></EncoderUnit>").Single()
    End Function

    <Fact>
    Public Sub ClientKeyGivesTokenAndRefusesWithoutRight()
        Dim svc As New TestService()
        Dim sid As String = Nothing
        Dim web = StartWithAdmin(svc, sid)
        Try
            ' Without a session cookie the key cannot be created.
            Assert.Equal("401 Not logged in as administrator", Send(web, "POST", "/api/addclientkey", "clientid=x&read=true"))
            ' A user with a valid session cookie but no administrator standing is refused in the
            ' same way, so a login alone does not grant this right.
            svc.db.GetCollection(Of csuser)("users").Insert(New csuser With {.Username = "user-" & sid})
            svc.db.GetCollection(Of RPCookie)("cookies").Insert(New RPCookie With {.Username = "user-" & sid, .SessionID = "u" & sid})
            Assert.Equal("401 Not logged in as administrator", Send(web, "POST", "/api/addclientkey", "clientid=x&read=true", "u" & sid))
            Dim clientid As String = Nothing
            Dim token = NewToken(web, sid, "read=true", clientid)
            Assert.Equal("401 Invalid client or secret", Send(web, "POST", "/api/token", "clientid=" & clientid & "&secret=wrong"))

            ' A read-only token lists packagers but is refused a write; missing or unknown tokens
            ' get 401.
            Assert.StartsWith("200 [", Send(web, "GET", "/api/packagers", token:=token))
            Assert.StartsWith("401", Send(web, "GET", "/api/packagers"))
            Assert.StartsWith("401", Send(web, "GET", "/api/packagers", token:="wrong"))
            Assert.Equal("401 Bearer token missing, expired or lacks Write", Send(web, "POST", "/api/setmetadata", "id=1&key=TITLE&value=x", token:=token))

            ' An expired token, and one whose client key was deleted, are refused.
            Dim tokens = svc.db.GetCollection(Of RPCookie)("apitokens")
            ' The token's expiry is moved one second into the past directly in the database, in
            ' round-trip "o" format, so no waiting is needed.
            Dim issued = tokens.FindOne(Function(x) x.SessionID.Equals(token))
            issued.Expirey = DateTime.UtcNow.AddSeconds(-1).ToString("o")
            tokens.Update(issued)
            Assert.StartsWith("401", Send(web, "GET", "/api/packagers", token:=token))
            ' This token belongs to a new client key with write rights; the 400 shows it passed
            ' authorisation and failed only on the missing key and value.
            Dim second = NewToken(web, sid, "read=true&write=true", clientid)
            Assert.StartsWith("400", Send(web, "POST", "/api/setmetadata", "id=1", token:=second))
            ' Here clientid names the second key, so deleting it must invalidate the token issued
            ' for it.
            Assert.Equal("200 Client Key Deleted", Send(web, "POST", "/api/deleteclientkey", "clientid=" & clientid, sid))
            Assert.StartsWith("401", Send(web, "GET", "/api/packagers", token:=second))
        Finally
            ' Stopping in Finally frees the web server even when an assertion fails.
            svc.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub EncodersAndPackagersListTheUnitAndOneById()
        Dim svc As New TestService()
        Dim sid As String = Nothing
        Dim web = StartWithAdmin(svc, sid)
        Try
            Dim eu = LoadApiUnit(svc)
            Dim token = NewToken(web, sid, "read=on")
            Assert.Equal("ApiUnit", Json(Send(web, "GET", "/api/encoders", token:=token))(0)("EncoderUnitName").ToString)
            ' Encoders by id return a single object, while packagers by id return an array, hence
            ' Assert.Single below.
            Assert.Equal("ApiUnit", Json(Send(web, "GET", "/api/encoders?id=" & eu.EncoderUnitGuid.ToString, token:=token))("EncoderUnitName").ToString)
            Dim packagers = Json(Send(web, "GET", "/api/packagers", token:=token))
            Assert.Contains(packagers, Function(p) p("Name").ToString = eu.HLSPackageManager.Name)
            Dim one = Json(Send(web, "GET", "/api/packagers?id=" & eu.HLSPackageManager.Id, token:=token))
            Assert.Equal(eu.HLSPackageManager.Name, Assert.Single(one)("Name").ToString)
        Finally
            svc.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub SetMetadataControlAndSplicesChangeThePackager()
        Dim svc As New TestService()
        Dim sid As String = Nothing
        Dim web = StartWithAdmin(svc, sid)
        Try
            Dim hls = LoadApiUnit(svc).HLSPackageManager
            Dim token = NewToken(web, sid, "read=true&write=true")
            Dim id = "id=" & hls.Id
            ' Each control call must change the same in-memory packager object that hls refers to.
            Assert.Equal("200 Packager Control Update", Send(web, "POST", "/api/packagercontrol", id & "&enabled=false", token:=token))
            Assert.False(hls.Enabled)
            Assert.Equal("200 Packager Control Update", Send(web, "POST", "/api/packagercontrol", id & "&enabled=true", token:=token))
            Assert.True(hls.Enabled)
            Assert.StartsWith("200", Send(web, "POST", "/api/setmetadata", id & "&key=TITLE&value=News", token:=token))
            Assert.Equal("News", hls.GetMetadata("TITLE"))
            ' Metadata key CUE must switch on segment marking.
            Assert.StartsWith("200", Send(web, "POST", "/api/setmetadata", id & "&key=CUE&value=10000", token:=token))
            Assert.True(hls.MarkSegments)
            ' The splice value is escaped because its ";" and "=" would otherwise split the form
            ' fields.
            Assert.StartsWith("200", Send(web, "POST", "/api/setmetadata", id & "&key=SPLICE&value=" & Uri.EscapeDataString("ACTION=OUT;ID=930371;IN=60000;DURATION=30000"), token:=token))

            ' The splice report lists event 930371 as pending and also records a SPLICE-SCHEDULED
            ' marker.
            Dim packager = Json(Send(web, "GET", "/api/splices?" & id, token:=token))("packagers")(0)
            Assert.Equal(930371, CInt(packager("pending")(0)("eventId")))
            Assert.Contains(packager("markers"), Function(m) m("type").ToString = "SPLICE-SCHEDULED")
            ' An unknown packager id yields 404 from the splice listing but 400 from setmetadata.
            Assert.StartsWith("404", Send(web, "GET", "/api/splices?id=99999", token:=token))
            Assert.Equal("400 Packager Not Found", Send(web, "POST", "/api/setmetadata", "id=99999&key=TITLE&value=x", token:=token))
        Finally
            svc.StopService()
        End Try
    End Sub

    <Fact>
    Public Sub OpenApiDescriptionIsServedAsJson()
        Dim svc As New TestService()
        Dim sid As String = Nothing
        Dim web = StartWithAdmin(svc, sid)
        Try
            ' The OpenAPI description is fetched without a token, and its paths must include the
            ' token endpoint.
            Dim answer = Send(web, "GET", "/api/openapi.json")
            Assert.StartsWith("200", answer)
            Assert.NotNull(Json(answer)("paths")("/api/token"))
        Finally
            svc.StopService()
        End Try
    End Sub
End Class
