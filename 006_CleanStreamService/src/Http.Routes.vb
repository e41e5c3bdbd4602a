Option Compare Text

Imports System.IO
Imports System.Diagnostics
Imports WebSocketSharp
Imports WebSocketSharp.Server
Imports WebSocketSharp.Net
Imports System.Web
Imports Newtonsoft.Json.Linq
Imports NAudio.Wave

Partial Public Class Http

    ''' <summary>
    ''' Routes the web server's GET and POST requests: /api/ paths go to their own handlers, the
    ''' login page and its style and script are open, and every other route needs the session found
    ''' from the JSESSIONID cookie. GET tries the session routes first and otherwise serves a file
    ''' from disk or from an embedded resource. POST reads the body once into a JObject, then hands
    ''' it to the settings, encoder and time-shift handlers, whose string answers ("" or "OK ..." on
    ''' success, error text, Nothing for an unknown path) become status codes and a SaveSettings
    ''' event. Login writes the session record that GetExtendedCookie later reads; CPU sampling,
    ''' websocket broadcasts and shutdown share the same server fields.
    ''' </summary>
    Private _lastCpuTime As TimeSpan = TimeSpan.Zero
    ''' <summary>
    ''' DateTime.MinValue means no sample has been taken yet, so the first GetCpuUsage tick only
    ''' records a baseline.
    ''' </summary>
    Private _lastCpuSampleUtc As DateTime = DateTime.MinValue

    ''' <summary>
    ''' GET: /api/* goes to ProcessApiGet; the login page and its style and script are open to
    ''' all; every other path needs the session of the JSESSIONID cookie: the routes below, and
    ''' otherwise a file of the www folder beside the program (or of the ccsWebserverResources
    ''' assembly), "/" being index.html. Without a session a page redirects to the login page and
    ''' a route answers 401.
    ''' </summary>
    Public Sub ProcessGet(ByVal sender As Object, ByVal e As HttpRequestEventArgs)
        Dim req As HttpListenerRequest = e.Request
        Dim res As HttpListenerResponse = e.Response
        Try
            Dim path As String = req.Url.AbsolutePath
            ' String.StartsWith is a method call and ignores Option Compare Text, so this prefix
            ' test is case-sensitive, unlike the = and <> comparisons below.
            If path.StartsWith("/api/") Then
                ProcessApiGet(req, res)
                Exit Sub
            End If

            ' The mapping happens before the open-path test, so the main page needs a session just
            ' like any other page.
            If path = "/" Then path = "/index.html"
            ' Under Option Compare Text these comparisons ignore case, so "/Login.html" is open
            ' too.
            If path <> "/login.html" AndAlso path <> "/style.css" AndAlso path <> "/app.js" Then
                Dim ccextend As ExtendedCookie = GetExtendedCookie(req)
                If Not ccextend.isLoggedin Then
                    ' Pages get a redirect, while scripts and data get a 401 status that they can
                    ' test instead of receiving the login page's HTML.
                    If path.EndsWith(".html") Then
                        res.Redirect(New Uri(req.Url, "/login.html").ToString)
                        res.Close()
                    Else
                        SendText(res, HttpStatusCode.Unauthorized, "Not logged in")
                    End If
                    Exit Sub
                End If
                ' When no session route matches, control falls through to file serving with the
                ' already mapped path.
                If ProcessSessionGet(path, req, res, ccextend) Then Exit Sub
            End If

            Dim contents As Byte() = Nothing
            ' TryReadFile looks in the server's document root; only when that fails is an embedded
            ' resource tried.
            If Not e.TryReadFile(path, contents) Then
                ' Resource names use dots, so "/js/app.js" is looked up as ".js.app.js".
                Dim resource As Stream = GetEmbeddedResource(path.Replace("/", "."))
                If resource IsNot Nothing Then
                    Using ms As New MemoryStream
                        resource.CopyTo(ms)
                        contents = ms.ToArray()
                    End Using
                End If
            End If
            If contents Is Nothing Then
                SendText(res, HttpStatusCode.NotFound, "Not Found")
            Else
                ' The content type is taken from the file extension of the path, not from the
                ' file's contents.
                res.ContentType = System.Web.MimeMapping.GetMimeMapping(path)
                res.StatusCode = HttpStatusCode.OK
                res.ContentLength64 = contents.Length
                res.Close(contents, True)
            End If
        Catch ex As Exception
            ' Only the innermost exception's message is logged, together with the raw URL.
            logger.Error("HTTP GET " & req.RawUrl & " - " & ex.GetBaseException().Message)
            ' The response may already be closed when the error happened, so a failure to send the
            ' 500 is swallowed.
            Try
                SendText(res, HttpStatusCode.InternalServerError, "Internal Server Error")
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' The GET routes of a logged-in user; False when path is none of them (a file then).
    ''' </summary>
    Private Function ProcessSessionGet(ByVal path As String, ByVal req As HttpListenerRequest, ByVal res As HttpListenerResponse, ByVal ccextend As ExtendedCookie) As Boolean
        ' Option Compare Text makes Select Case ignore case here, so "/Settings" matches
        ' "/settings".
        Select Case path
            Case "/logout"
                Logout(req, res, ccextend)
            Case "/add"
                ' A -1 from GetNextID is taken to mean that no licensed slot is free for another
                ' unit.
                If service.GetNextID(EncoderUnit) = -1 Then
                    SendText(res, HttpStatusCode.BadRequest, "Licence count exceeded")
                Else
                    ' The event's handler adds the unit; the reply is the refreshed settings JSON,
                    ' so the page can show it at once.
                    RaiseEvent AddNewPlayer()
                    SendText(res, HttpStatusCode.OK, buildJsonArray_settings(ccextend), "application/json")
                End If
            Case "/listen"
                ProcessListen(req, res)
            Case "/playerstring"
                ' An HtmlDocument that nothing was appended to has no text to give back.
                SendText(res, HttpStatusCode.OK, If(EncoderUnit.Count = 0, "", SendPlayerString()), "text/html; charset=utf-8")
            Case "/settings"
                SendText(res, HttpStatusCode.OK, buildJsonArray_settings(ccextend), "application/json")
            Case "/logs"
                SendText(res, HttpStatusCode.OK, buildJsonArray_Logs(), "application/json")
            Case "/encoders"
                ' Here the id is matched against the unit's playerid text, not its GUID as
                ' /audio/encoder/ and /debug/encoder use.
                Dim id As String = req.QueryString("id")
                If String.IsNullOrEmpty(id) Then
                    SendText(res, HttpStatusCode.OK, GetJSONObjectParseErrors(EncoderUnit), "application/json")
                Else
                    Dim eu As EncoderUnit = EncoderUnit.Find(Function(x) CStr(x.playerid) = id)
                    If eu Is Nothing Then
                        SendText(res, HttpStatusCode.NotFound, "Encoder not found")
                    Else
                        SendText(res, HttpStatusCode.OK, GetJSONObjectParseErrors(eu), "application/json")
                    End If
                End If
            Case "/audio/devices"
                ' Only the exact value "1" forces a fresh enumeration; any other value may be
                ' answered from the catalog's cache.
                SendText(res, HttpStatusCode.OK, BuildAudioDeviceCatalog(req.QueryString("refresh") = "1"), "application/json")
            Case "/getasiochannels"
                ' This reads the legacy lists, which may be up to ten seconds old; the key is
                ' absent when no ASIO object exists.
                Dim asio As JToken = BuildLegacyDeviceListsJson(False)("availableAsioDevices")
                ' asioLoaded lets the page tell "ASIO not loaded" apart from "no ASIO drivers",
                ' since both give an empty array.
                SendText(res, HttpStatusCode.OK, New JObject(New JProperty("asioLoaded", service._asioout IsNot Nothing), New JProperty("availableAsioDevices", If(asio, New JArray))).ToString, "application/json")
            Case "/debug/encoder"
                Dim id As String = req.QueryString("id")
                Dim diagnostics As New JArray
                ' The loop runs over a ToList copy, so units added or removed meanwhile do not
                ' break it; an empty id selects every unit.
                For Each eu As EncoderUnit In EncoderUnit.ToList()
                    If String.IsNullOrEmpty(id) OrElse eu.EncoderUnitGuid.ToString = id Then diagnostics.Add(eu.GetDiagnostics())
                Next
                ' Only a requested id with no match gives 404; with no id and no units the reply
                ' is an empty encoders array.
                If Not String.IsNullOrEmpty(id) AndAlso diagnostics.Count = 0 Then
                    SendText(res, HttpStatusCode.NotFound, "Encoder not found")
                Else
                    SendText(res, HttpStatusCode.OK, New JObject(New JProperty("utc", DateTime.UtcNow.ToString("o")), New JProperty("encoders", diagnostics)).ToString, "application/json")
                End If
            Case "/debug/audio"
                ' Unlike /audio/devices, this always enumerates afresh.
                SendText(res, HttpStatusCode.OK, BuildAudioDeviceCatalog(True), "application/json")
            Case "/debug"
                ' /debug is the only route here that also needs the administrator flag.
                If Not checkIsLoggedInandAdmin(ccextend) Then
                    SendText(res, HttpStatusCode.Forbidden, "Administrators only")
                Else
                    res.AddHeader("Content-Disposition", "attachment; filename=""debug.json""")
                    SendText(res, HttpStatusCode.OK, buildJsonArray_settings(ccextend), "application/json")
                End If
            Case Else
                ' This prefix test is case-sensitive (StartsWith), and a False return sends the
                ' path on to file serving.
                If Not path.StartsWith("/audio/encoder/") Then Return False
                ' The rest of the path is the GUID, e.g. "/audio/encoder/abc" looks up "abc".
                Dim eu As EncoderUnit = FindEncoderUnit(path.Substring("/audio/encoder/".Length))
                If eu Is Nothing Then
                    SendText(res, HttpStatusCode.NotFound, "Encoder not found")
                Else
                    Dim config As New JObject(New JProperty("encoderGuid", eu.EncoderUnitGuid.ToString), New JProperty("encoderName", eu.EncoderUnitName),
                                              New JProperty("audioInputMode", eu.AudioInputMode.ToString), New JProperty("audioConfig", eu.GetAudioConfig().ToJObject()))
                    ' Only RTP units get the "rtp" section, copied from their diagnostics.
                    If eu.AudioInputMode = AudioInputInterface.WaveInputMode.RTP Then config("rtp") = eu.GetDiagnostics()("rtp")
                    SendText(res, HttpStatusCode.OK, config.ToString, "application/json")
                End If
        End Select
        ' Every branch that reaches here has already sent its response.
        Return True
    End Function

    ''' <summary>
    ''' POST: /api/* goes to ProcessApiPost; /login.html logs in; every other route needs the
    ''' session and takes a JSON body or a form.
    ''' </summary>
    Public Sub ProcessPost(ByVal sender As Object, ByVal e As HttpRequestEventArgs)
        Dim req As HttpListenerRequest = e.Request
        Dim res As HttpListenerResponse = e.Response
        Try
            Dim path As String = req.Url.AbsolutePath
            If path.StartsWith("/api/") Then
                ProcessApiPost(req, res)
                Exit Sub
            End If
            ' Checked before the body is read here, because ProcessLuaPost copies the raw input
            ' stream itself and also accepts a bearer token in place of a session.
            If path = "/lua" OrElse path.StartsWith("/lua/") Then
                ProcessLuaPost(req, res)
                Exit Sub
            End If
            ' A body that starts with "{" but is not valid JSON throws here and ends up as the 500
            ' answer below.
            Dim data As JObject = ReadPostData(req)
            ' Login must be handled before the session check, since the caller has no session yet.
            If path = "/login.html" Then
                Login(req, res, data)
                Exit Sub
            End If
            Dim ccextend As ExtendedCookie = GetExtendedCookie(req)
            If Not ccextend.isLoggedin Then
                SendText(res, HttpStatusCode.Unauthorized, "Not logged in")
                Exit Sub
            End If
            If path = "/logout" Then
                Logout(req, res, ccextend)
            ElseIf path = "/deleteencoderunit" Then
                ' This route takes the unit from "guid", while the other unit routes use
                ' "encoderGuid".
                Dim eu As EncoderUnit = FindEncoderUnit(PostValue(data, "guid"))
                If eu Is Nothing Then
                    SendText(res, HttpStatusCode.NotFound, "Encoder not found")
                Else
                    RaiseEvent DeletePlayer(eu.EncoderUnitGuid.ToString)
                    SendText(res, HttpStatusCode.OK, "Deleted")
                End If
            ElseIf path = "/getaudioinputconfig" Then
                ' The catalog is a copy of the cached lists, so the unit's keys added below do not
                ' leak into the cache; an unknown GUID gets the bare catalog.
                Dim catalog As JObject = BuildLegacyDeviceListsJson(False)
                Dim eu As EncoderUnit = FindEncoderUnit(PostValue(data, "encoderGuid"))
                If eu IsNot Nothing Then
                    Dim inputSettings As New JObject
                    ' The unit's settings are copied first, so channelmixmode below overwrites any
                    ' setting of the same name.
                    For Each kv As KeyValuePair(Of String, String) In eu.AudioInputSettings
                        inputSettings(kv.Key) = kv.Value
                    Next
                    inputSettings("channelmixmode") = eu.ChannelMixMode.ToString
                    catalog("encoderGuid") = eu.EncoderUnitGuid.ToString
                    catalog("encoderName") = eu.EncoderUnitName
                    catalog("audioInputMode") = eu.AudioInputMode.ToString
                    catalog("audioInputSettings") = inputSettings
                End If
                SendText(res, HttpStatusCode.OK, catalog.ToString, "application/json")
            ElseIf {"/saveglobalsettings", "/saveemailsettings", "/addemailgroup", "/deleteemailgroup", "/addluascript", "/updateluascript", "/deleteluascript", "/addluareceiver", "/deleteluareceiver"}.Contains(path.ToLower) Then
                If Not checkIsLoggedInandAdmin(ccextend) Then
                    SendText(res, HttpStatusCode.Forbidden, "Administrators only")
                Else
                    Dim answer As String = ProcessSettingsPost(path.ToLower, data)
                    ' "" means success: only then is SaveSettings raised and "Saved" answered.
                    If answer = "" Then
                        RaiseEvent SaveSettings()
                        SendText(res, HttpStatusCode.OK, "Saved")
                    Else
                        SendText(res, HttpStatusCode.BadRequest, answer)
                    End If
                End If
            Else
                ' Every other path needs a unit; the 404 text says "Encoder not found" only for a
                ' known unit route, and "Not Found" for anything else.
                Dim eu As EncoderUnit = FindEncoderUnit(PostValue(data, "encoderGuid"))
                If eu Is Nothing Then
                    SendText(res, HttpStatusCode.NotFound, If(EncoderRoutes.Contains(path.ToLower), "Encoder not found", "Not Found"))
                    Exit Sub
                End If
                Dim answer As String = ProcessEncoderPost(path, eu, data)
                ' Nothing means no handler knew the path.
                If answer Is Nothing Then
                    SendText(res, HttpStatusCode.NotFound, "Not Found")
                ElseIf answer.StartsWith("OK") Then
                    RaiseEvent SaveSettings()
                    ' The "OK" prefix is stripped: "OK Added" answers "Added", "OK 5" answers "5"
                    ' and a bare "OK" answers an empty body.
                    SendText(res, HttpStatusCode.OK, answer.Substring(2).Trim)
                Else
                    SendText(res, HttpStatusCode.BadRequest, answer)
                End If
            End If
        Catch ex As Exception
            logger.Error("HTTP POST " & req.RawUrl & " - " & ex.GetBaseException().Message)
            Try
                SendText(res, HttpStatusCode.InternalServerError, "Internal Server Error")
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>
    ''' Lower-case names of the unit routes; used only to pick the 404 text when the unit is
    ''' missing.
    ''' </summary>
    Private Shared ReadOnly EncoderRoutes As String() = {"/updateencoderinstance", "/enabledprocessor", "/bypassprocessor", "/addhlsoutputinstance", "/updatehlsoutputinstance", "/updatehlsencoderstate",
        "/updatertmpencoderinstance", "/updatertmpoutputinstance", "/deletertmpinstance", "/updateicecastencoderinstance", "/updateicecastoutputinstance", "/deleteicecastinstance",
        "/addtimeshiftedmanifest", "/updatetimeshiftedmanifest", "/removetimeshiftedmanifest"}

    ''' <summary>
    ''' The routes that change one unit (its encoderGuid): "OK ..." when changed (Settings.xml is
    ''' saved then), an error text, or Nothing for a path that is none of them.
    ''' </summary>
    Private Function ProcessEncoderPost(ByVal path As String, ByVal eu As EncoderUnit, ByVal data As JObject) As String
        ' The path is not lower-cased here; Option Compare Text still makes Select Case ignore
        ' case, which is how "/updateHLSEncoderState" below matches "/updatehlsencoderstate".
        Select Case path
            Case "/updateencoderinstance"
                Dim newName As String = PostValue(data, "encoderName")
                ' A blank name becomes Nothing, so the unit keeps its current name.
                If newName = "" Then newName = Nothing
                Dim msg As String = ""
                ' Three forms are accepted, in this order of precedence: a full audioConfig
                ' object, an audioInputMode with its settings, or a rename alone.
                If TypeOf data("audioConfig") Is JObject Then
                    msg = eu.Reconfigure(AudioInputConfig.FromJObject(CType(data("audioConfig"), JObject)), newName)
                ElseIf PostValue(data, "audioInputMode") <> "" Then
                    Dim mode As AudioInputInterface.WaveInputMode
                    ' The mode is upper-cased before this case-sensitive TryParse, so a lower-case
                    ' mode name still parses.
                    If Not [Enum].TryParse(PostValue(data, "audioInputMode").ToUpperInvariant, mode) Then Return "Invalid mode or settings"
                    Dim inputSettings As New Dictionary(Of String, String)
                    ' The settings come from a nested audioInputSettings object when there is one;
                    ' otherwise from the top-level fields, leaving out the three control keys.
                    Dim source As JObject = If(TryCast(data("audioInputSettings"), JObject), data)
                    For Each prop As JProperty In source.Properties()
                        If source Is data AndAlso {"encoderguid", "audioinputmode", "encodername"}.Contains(prop.Name.ToLower) Then Continue For
                        ' Keys are lower-cased and blank values are dropped, so posting an empty
                        ' field does not store an empty setting.
                        If prop.Value.ToString <> "" Then inputSettings(prop.Name.ToLower) = prop.Value.ToString
                    Next
                    msg = eu.Reconfigure(mode, inputSettings, newName)
                ElseIf newName IsNot Nothing Then
                    eu.EncoderUnitName = newName
                End If
                ' An empty message from Reconfigure, or a rename alone, counts as success.
                Return If(msg = "", "OK Configuration updated", msg)
            Case "/enabledprocessor"
                Dim enabled As Boolean = PostBoolean(data, "enabled", True)
                ' Only switching a unit on that is currently off is counted: with a licence for 2
                ' processors and 2 units already on, a third is refused; with no licence object
                ' the limit is 0.
                If enabled AndAlso Not eu.ProcessorEnabled AndAlso EncoderUnit.FindAll(Function(x) x.ProcessorEnabled).Count >= If(EPLicence Is Nothing, 0, EPLicence.ProcessorCount) Then
                    Return "Processor licence count exceeded"
                End If
                eu.ProcessorEnabled = enabled
                Return "OK"
            Case "/bypassprocessor"
                Dim bypass As Boolean = PostBoolean(data, "bypass", True)
                eu.bypassAudioProcessor = bypass
                ' ProcessorBypassed takes the text "True" or "False", and only when the unit has a
                ' StereoTool object.
                If eu.StereoTool IsNot Nothing Then eu.ProcessorBypassed = CStr(bypass)
                Return "OK"
            Case "/addhlsoutputinstance"
                If eu.HLSPackageManager Is Nothing Then
                    ' The packager is created on the first output; spaces in the unit name become
                    ' underscores, e.g. "Main Studio" gives "Main_Studio", and it is registered
                    ' with the Lua engine.
                    eu.LoadPackageManager(eu.EncoderUnitName.Replace(" ", "_"))
                    service.luaEngine.AddPackager(eu.HLSPackageManager)
                End If
                Dim enabled As Boolean = PostBoolean(data, "enabled", True)
                Dim name As String = PostValue(data, "name")
                ' The type is upper-cased, so "sftp" also works; FTP defaults to port 21 and SFTP
                ' to 22.
                Select Case PostValue(data, "type").ToUpper
                    Case "FILE"
                        eu.AddFileOutputs(PostValue(data, "directory"), enabled, name)
                    Case "FTP"
                        eu.AddFTPOutputs(PostValue(data, "directory"), enabled, name, PostValue(data, "password"), PostValue(data, "username"), PostInteger(data, "port", 21), PostValue(data, "baseaddress"))
                    Case "SFTP"
                        eu.AddSFTPOutputs(PostValue(data, "directory"), enabled, name, PostValue(data, "password"), PostValue(data, "username"), PostInteger(data, "port", 22), PostValue(data, "baseaddress"))
                    Case "WEBDAV"
                        eu.AddWebDavOutputs(PostValue(data, "directory"), enabled, name, PostValue(data, "password"), PostValue(data, "username"), PostValue(data, "baseaddress"))
                    Case "S3"
                        eu.AddS3Outputs(PostValue(data, "region"), PostValue(data, "bucketname"), PostValue(data, "bucketpath"), PostValue(data, "accesskey"), PostValue(data, "secretkey"), name, enabled)
                    Case Else
                        Return "Unknown output type (FILE, FTP, SFTP, WEBDAV or S3)"
                End Select
                Return "OK Added"
            Case "/updatehlsoutputinstance"
                Dim id As Integer = PostInteger(data, "id", -1)
                ' A unit without a packager has no outputs, so any id then answers "Output not
                ' found".
                Dim output As HLS.IHLSOutput = If(eu.HLSPackageManager Is Nothing, Nothing, eu.HLSPackageManager.Outputs.FirstOrDefault(Function(x) x.Id = id))
                If output Is Nothing Then Return "Output not found"
                If PostBoolean(data, "delete", False) Then
                    eu.HLSPackageManager.DeleteOutput(id)
                    Return "OK Deleted"
                End If
                If PostValue(data, "name") <> "" Then output.Name = PostValue(data, "name")
                If PostValue(data, "enabled") <> "" Then output.Enabled = PostBoolean(data, "enabled", True)
                ' Each pair maps a form field to a property name; a property is set only when this
                ' output type has a writable property of that name and the field is not blank.
                For Each field As String() In New String()() {New String() {"directory", "OutputDirectory"}, New String() {"baseaddress", "BaseAddress"}, New String() {"username", "UserName"}, New String() {"password", "Password"}, New String() {"port", "Port"}}
                    Dim prop As Reflection.PropertyInfo = output.GetType().GetProperty(field(1))
                    If prop IsNot Nothing AndAlso prop.CanWrite AndAlso PostValue(data, field(0)) <> "" Then
                        ' ChangeType with the invariant culture turns the text into the property's
                        ' type, e.g. "2121" into an Integer Port; text that does not convert
                        ' throws and becomes a 500.
                        prop.SetValue(output, Convert.ChangeType(PostValue(data, field(0)), prop.PropertyType, System.Globalization.CultureInfo.InvariantCulture))
                    End If
                Next
                Return "OK Updated"
            Case "/updateHLSEncoderState"
                If eu.HLSPackageManager Is Nothing Then Return "The unit has no HLS packager"
                Dim profile As CleanStreamPrototypes.CodecProfile
                ' The encoder is found by id first, and failing that by profile plus bitrate
                ' (bitrate 0 when none is posted).
                Dim encoder As HLS.HLSEncoder = eu.HLSPackageManager.Encoders.FirstOrDefault(Function(x) x.Id = PostInteger(data, "id", -1))
                If encoder Is Nothing AndAlso [Enum].TryParse(PostValue(data, "profile"), True, profile) Then
                    encoder = eu.HLSPackageManager.Encoders.FirstOrDefault(Function(x) x.Profile = profile AndAlso x.Bitrate = PostInteger(data, "bitrate", 0))
                End If
                If PostBoolean(data, "enabled", True) Then
                    ' Enabling an encoder that already exists and disabling one that is not there
                    ' both answer "OK" without changing anything.
                    If encoder IsNot Nothing Then Return "OK"
                    If Not [Enum].TryParse(PostValue(data, "profile"), True, profile) Then Return "Unknown profile"
                    ' A new encoder takes 64000 as its bitrate when none is posted.
                    eu.AddEncoders(profile, PostInteger(data, "bitrate", 64000))
                ElseIf encoder IsNot Nothing Then
                    eu.HLSPackageManager.DeleteEncoding(encoder.Id)
                End If
                Return "OK"
            Case "/updatertmpencoderinstance", "/updateicecastencoderinstance"
                Dim isRtmp As Boolean = path = "/updatertmpencoderinstance"
                Dim id As Integer = PostInteger(data, "id", -1)
                ' The defaults are AAC+ stereo for RTMP and MP3 stereo for Icecast; a posted
                ' profile must parse, otherwise the request is refused.
                Dim profile As CleanStreamPrototypes.CodecProfile = If(isRtmp, CleanStreamPrototypes.CodecProfile.AACPlusStereo, CleanStreamPrototypes.CodecProfile.MP3Stereo)
                If PostValue(data, "profile") <> "" AndAlso Not [Enum].TryParse(PostValue(data, "profile"), True, profile) Then Return "Unknown profile"
                ' CObj gives both branches of If the common type Object, so either packager type
                ' can be held.
                Dim packager As Object = If(isRtmp, CObj(eu.RTMPPackageManagers.Find(Function(x) x.Id = id)), eu.IcecastPackageManagers.Find(Function(x) x.Id = id))
                If packager Is Nothing Then
                    ' An id that matches nothing, including the default -1, creates a new
                    ' packager, named "Rtmp Encoder" or "Icecast Encoder" when no name is posted.
                    Dim name As String = If(PostValue(data, "name") = "", If(isRtmp, "Rtmp Encoder", "Icecast Encoder"), PostValue(data, "name"))
                    Dim newId As Integer = NextOutputPackagerId()
                    If isRtmp Then
                        ' New packagers always take 48 kHz 16-bit stereo input, a 32000 bitrate
                        ' and no delay unless these are posted.
                        Dim rtmp As New RtmpBufferPackager(New rtmpSettings With {.Name = name, .Profile = profile, .Bitrate = PostInteger(data, "bitrate", 32000), .Id = newId, .AudioDelay = PostInteger(data, "delay", 0)}, New WaveFormat(48000, 16, 2))
                        eu.AddRTMPPackager(rtmp)
                        ' The packager is registered with the Lua engine before it starts.
                        service.luaEngine.AddPackager(rtmp.rtmpPackager)
                        rtmp.StartPackager()
                    Else
                        Dim ice As New IcecastBufferPackager(New icecastSettings With {.Name = name, .Profile = profile, .Bitrate = PostInteger(data, "bitrate", 32000), .Id = newId, .AudioDelay = PostInteger(data, "delay", 0)}, New WaveFormat(48000, 16, 2))
                        eu.AddIcecastPackager(ice)
                        service.luaEngine.AddPackager(ice.icecastPackager)
                        ice.StartPackager()
                    End If
                    ' The new id goes back to the page as the answer text (ProcessPost strips
                    ' "OK").
                    Return "OK " & newId
                End If
                ' inner is an Object, so Profile, Bitrate, Enabled, Stop and Play below are
                ' resolved at run time on whichever packager type it holds.
                Dim inner As Object = If(isRtmp, CObj(CType(packager, RtmpBufferPackager).rtmpPackager), CType(packager, IcecastBufferPackager).icecastPackager)
                If PostValue(data, "profile") <> "" Then inner.Profile = profile
                ' A bitrate that does not parse keeps the current one.
                If PostValue(data, "bitrate") <> "" Then inner.Bitrate = PostInteger(data, "bitrate", inner.Bitrate)
                If (PostValue(data, "profile") <> "" OrElse PostValue(data, "bitrate") <> "") AndAlso inner.Enabled Then
                    ' A playing packager starts again, so that its stream takes the new encoding.
                    inner.Stop()
                    inner.Play()
                End If
                ' The delay belongs to the outer buffer packager, not to the inner packager.
                If PostValue(data, "delay") <> "" Then packager.Delay = PostInteger(data, "delay", 0)
                Return "OK " & id
            Case "/updatertmpoutputinstance"
                ' packagerId picks the packager and id picks its output; an id of -1 adds a new
                ' output.
                Dim packager As RtmpBufferPackager = eu.RTMPPackageManagers.Find(Function(x) x.Id = PostInteger(data, "packagerId", -1))
                If packager Is Nothing Then Return "Packager not found"
                Dim id As Integer = PostInteger(data, "id", -1)
                ' An existing output is replaced rather than edited: it is removed and added again
                ' under the same id, so every field must be posted again or it is left blank or
                ' defaulted.
                If id <> -1 Then eu.RemoveRtmpPackagerOutput(packager.Id, id)
                ' The port defaults to 1935.
                eu.AddRtmpPackagerOutput(packager.Id, New RTMP.RTMPSocket With {.Id = id, .Name = PostValue(data, "name"), .Host = PostValue(data, "host"), .Port = PostInteger(data, "port", 1935),
                                         .PublishPath = PostValue(data, "publishpath"), .StreamName = PostValue(data, "streamname"), .Username = PostValue(data, "username"), .Password = PostValue(data, "password")})
                Return "OK Updated"
            Case "/updateicecastoutputinstance"
                Dim packager As IcecastBufferPackager = eu.IcecastPackageManagers.Find(Function(x) x.Id = PostInteger(data, "packagerId", -1))
                If packager Is Nothing Then Return "Packager not found"
                Dim id As Integer = PostInteger(data, "id", -1)
                If id <> -1 Then eu.RemoveIcecastPackagerOutput(packager.Id, id)
                ' The Icecast mount is stored as PublishPath; the port defaults to 8000.
                eu.AddIcecastPackagerOutput(packager.Id, New Icecast.IcecastSocket With {.Id = id, .Name = PostValue(data, "name"), .Host = PostValue(data, "host"), .Port = PostInteger(data, "port", 8000),
                                            .PublishPath = PostValue(data, "mount"), .StreamName = PostValue(data, "streamname"), .Username = PostValue(data, "username"), .Password = PostValue(data, "password"),
                                            .Url = PostValue(data, "url"), .Genre = PostValue(data, "genre"), .Description = PostValue(data, "description")})
                Return "OK Updated"
            Case "/deletertmpinstance", "/deleteicecastinstance"
                ' With outputId only that output of the packager goes, otherwise the packager.
                Dim id As Integer = PostInteger(data, "id", -1)
                Dim outputId As Integer = PostInteger(data, "outputId", -1)
                If path = "/deletertmpinstance" Then
                    If eu.RTMPPackageManagers.Find(Function(x) x.Id = id) Is Nothing Then Return "Packager not found"
                    ' The Lua engine lets go of the packager only when the whole packager is
                    ' deleted, not for a single output.
                    If outputId = -1 Then service.luaEngine.RemovePackager(eu.RTMPPackageManagers.Find(Function(x) x.Id = id).rtmpPackager)
                    If outputId <> -1 Then eu.RemoveRtmpPackagerOutput(id, outputId) Else eu.RemoveRTMPPackager(id)
                Else
                    If eu.IcecastPackageManagers.Find(Function(x) x.Id = id) Is Nothing Then Return "Packager not found"
                    If outputId = -1 Then service.luaEngine.RemovePackager(eu.IcecastPackageManagers.Find(Function(x) x.Id = id).icecastPackager)
                    If outputId <> -1 Then eu.RemoveIcecastPackagerOutput(id, outputId) Else eu.RemoveIcecastPackager(id)
                End If
                Return "OK Deleted"
        End Select
        ' Any path not handled above goes to the time-shift routes, which return Nothing for a
        ' path they do not know.
        Return ProcessTimeShiftPost(path, eu, data)
    End Function

    ''' <summary>
    ''' The RTMP and Icecast packagers of all units share one id space (the id /api/packagers
    ''' lists); a new one takes the highest plus one.
    ''' </summary>
    Private Function NextOutputPackagerId() As Integer
        ' Starting at 0 makes the first id 1; RTMP ids 1 and 3 with Icecast id 2 give 4, and
        ' deleting the highest lets its id be taken again.
        Dim maxId As Integer = 0
        For Each eu As EncoderUnit In EncoderUnit.ToList()
            For Each p As RtmpBufferPackager In eu.RTMPPackageManagers
                maxId = Math.Max(maxId, p.Id)
            Next
            For Each p As IcecastBufferPackager In eu.IcecastPackageManagers
                maxId = Math.Max(maxId, p.Id)
            Next
        Next
        Return maxId + 1
    End Function

    ''' <summary>
    ''' The settings page's posts (administrators only): "" when changed (Settings.xml is saved
    ''' then), otherwise the error text.
    ''' </summary>
    Private Function ProcessSettingsPost(ByVal path As String, ByVal data As JObject) As String
        ' In the two save routes only fields that are posted non-blank change; everything else
        ' keeps its current value.
        Select Case path
            Case "/saveglobalsettings"
                ' A value that does not parse as an integer keeps the current setting.
                If PostValue(data, "defaultEncodingRate") <> "" Then service.defaultEncodingRate = PostInteger(data, "defaultEncodingRate", service.defaultEncodingRate)
                If PostValue(data, "keepsLogsForDays") <> "" Then
                    service.keepsLogsForDays = PostInteger(data, "keepsLogsForDays", service.keepsLogsForDays)
                    ' Changing the retention reschedules the log purge for the "logs" folder
                    ' beside the program.
                    If service.ScheduleEngine IsNot Nothing Then service.ScheduleEngine.ScheduleLogPurge(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "logs"), service.keepsLogsForDays)
                End If
                If PostValue(data, "luaEngineStartUpDelay") <> "" Then service.startLuaScriptDelay = PostInteger(data, "luaEngineStartUpDelay", service.startLuaScriptDelay)
                ' Sorting mode and theme are posted as the number of the enum member.
                If PostValue(data, "sortingMode") <> "" Then service.sortingoptions = CType(PostInteger(data, "sortingMode", 0), CleanStream.Sorting)
                If PostValue(data, "webTheme") <> "" Then cssTheme = CType(PostInteger(data, "webTheme", 0), bootstrapTheme)
                If PostValue(data, "webApiLogging") <> "" Then service.http.LoggingEnabled = PostBoolean(data, "webApiLogging", False)
                If PostValue(data, "syslogEnabled") <> "" Then service.syslogEnabled = PostBoolean(data, "syslogEnabled", False)
                If PostValue(data, "syslogRemoteAddress") <> "" Then service.syslogServer = PostValue(data, "syslogRemoteAddress")
                If PostValue(data, "syslogRemotePort") <> "" Then service.syslogPort = PostInteger(data, "syslogRemotePort", service.syslogPort)
                ' This is the global password that Login checks for "admin".
                If PostValue(data, "password") <> "" Then EPLicence.loginpassword = PostValue(data, "password")
            Case "/saveemailsettings"
                If PostValue(data, "server") <> "" Then EmailServerSettings.Server.server = PostValue(data, "server")
                If PostValue(data, "port") <> "" Then EmailServerSettings.Server.port = PostInteger(data, "port", 25)
                If PostValue(data, "auth") <> "" Then EmailServerSettings.Server.auth = PostBoolean(data, "auth", False)
                If PostValue(data, "user") <> "" Then EmailServerSettings.Server.user = PostValue(data, "user")
                If PostValue(data, "pass") <> "" Then EmailServerSettings.Server.pass = PostValue(data, "pass")
                If PostValue(data, "mailfrom") <> "" Then EmailServerSettings.Server.mailfrom = PostValue(data, "mailfrom")
                If PostValue(data, "sendAudio") <> "" Then
                    EmailServerSettings.Server.sendAudio = PostBoolean(data, "sendAudio", False)
                    ' The flag is mirrored onto the service so that it takes effect there as well.
                    service.mailsendaudio = EmailServerSettings.Server.sendAudio
                End If
            Case "/addemailgroup"
                If PostValue(data, "name") = "" Then Return "A group needs a name"
                ' Each group gets a fresh GUID, which /deleteemailgroup can match later.
                Dim group As New EmailGroup With {.groupname = PostValue(data, "name"), ._guid = Guid.NewGuid.ToString, .address = New List(Of String)}
                ' Addresses may be separated by commas, semicolons or spaces, e.g. "a,b; c" gives
                ' three entries; empty pieces are dropped.
                For Each address As String In PostValue(data, "addresses").Split({","c, ";"c, " "c}, StringSplitOptions.RemoveEmptyEntries)
                    group.address.Add(address)
                Next
                EmailServerSettings.emailGroups.Add(group)
            Case "/deleteemailgroup"
                ' The posted "guid" may hold either the GUID or the group name; every group that
                ' matches is removed.
                If EmailServerSettings.emailGroups.RemoveAll(Function(x) x._guid = PostValue(data, "guid") OrElse x.groupname = PostValue(data, "guid")) = 0 Then Return "Group not found"
            Case "/addluascript", "/updateluascript", "/deleteluascript"
                ' Kept in the database too (Http.LuaAndTimeShift.vb).
                Return ProcessLuaScriptPost(path, data)
            Case "/addluareceiver"
                Dim rx As LuaEngine.IDataChannelReceive
                ' Option Compare Text makes these type names match regardless of case.
                Select Case PostValue(data, "type")
                    Case "udp"
                        rx = New LuaEngine.UdpRxDataChannel(PostInteger(data, "port", 0))
                    Case "tcpServer"
                        rx = New LuaEngine.TcpRxServerDataChannel(PostInteger(data, "port", 0))
                    Case "tcpClient"
                        rx = New LuaEngine.TcpRxClientDataChannel(PostValue(data, "address"), PostInteger(data, "port", 0)) With {.InitMsg = PostValue(data, "initMsg")}
                    Case "axia"
                        ' Axia receivers default to the LWRP port when none is posted.
                        rx = New LuaEngine.AxiaRxDataChannel(PostValue(data, "address"), PostInteger(data, "port", CleanStream.LwrpPort))
                    Case "eventTimer"
                        Dim time As TimeSpan
                        ' The time is read with TimeSpan.TryParse, e.g. "06:30:00".
                        If Not TimeSpan.TryParse(PostValue(data, "time"), time) Then Return "An event timer needs a time (hh:mm:ss)"
                        rx = New LuaEngine.LuaTimer(If(PostValue(data, "name") <> "", PostValue(data, "name"), "Timer"), time)
                    Case "fileWatcher"
                        rx = New LuaEngine.FileWatcherDataChannel(PostValue(data, "path"), If(PostValue(data, "filter") <> "", PostValue(data, "filter"), "*.*"))
                    Case "zettaClient"
                        rx = New LuaEngine.ZettaClientDataChannel(PostValue(data, "address"), PostInteger(data, "port", 0), PostValue(data, "username"), PostValue(data, "password"))
                    Case Else
                        Return "Unknown receiver type (udp, tcpServer, tcpClient, axia, eventTimer, fileWatcher or zettaClient)"
                End Select
                ' A timer took its name ("EventTimer: name") in the constructor, as LoadSettings makes it.
                If PostValue(data, "name") <> "" AndAlso rx.Type <> "eventTimer" Then rx.Name = PostValue(data, "name")
                Try
                    ' The receiver is added to the engine before it connects; a failure in either
                    ' step returns its message as the error.
                    service.luaEngine.AddReceiver(rx)
                    rx.Connect()
                Catch ex As Exception
                    Return ex.Message
                End Try
            Case "/deleteluareceiver"
                Dim rx As LuaEngine.IDataChannelReceive = service.luaEngine.GetReceivers().Find(Function(x) x.Id = PostInteger(data, "id", -1))
                ' The HTTP server is itself one of the engine's receivers and cannot be deleted
                ' through this route.
                If rx Is Nothing OrElse rx Is service.http Then Return "Receiver not found"
                rx.Disconnect()
                service.luaEngine.RemoveReceiver(rx)
        End Select
        ' Every branch that does not return earlier counts as success.
        Return ""
    End Function

    ''' <summary>
    ''' A user of "users" with his password, an AD user (or a member of an AD group that has a
    ''' user record) through the directory, or the built-in administrator "admin" with the global
    ''' password of Settings.xml, gets a new session: an RPCookie in "cookies" and the JSESSIONID
    ''' cookie; then the main page.
    ''' </summary>
    Private Sub Login(ByVal req As HttpListenerRequest, ByVal res As HttpListenerResponse, ByVal data As JObject)
        ' Fields are looked up by name ignoring case, so "Username" works as well.
        Dim username As String = PostValue(data, "username")
        Dim password As String = PostValue(data, "password")
        Dim sessionUser As String = Nothing
        Dim adGroup As String = ""
        Dim users As LiteDB.ILiteCollection(Of csuser) = db.GetCollection(Of csuser)("users")
        ' String.Equals inside the query is case-sensitive, so the user record must match the
        ' posted name exactly.
        Dim user As csuser = users.Find(Function(x) x.Username.Equals(username)).FirstOrDefault()
        ' An empty password never logs in: this branch leaves sessionUser as Nothing.
        If password = "" Then
        ElseIf username = "admin" AndAlso EPLicence IsNot Nothing AndAlso EPLicence.loginpassword <> "" AndAlso password = EPLicence.loginpassword Then
            ' A user record is created for "admin" the first time, flagged as administrator.
            If user Is Nothing Then users.Insert(New csuser With {.Username = "admin", .isAdmin = True})
            sessionUser = "admin"
        ElseIf user IsNot Nothing AndAlso Not user.adUser AndAlso Not user.adGroup Then
            If user.Password = password Then sessionUser = user.Username
        ElseIf user IsNot Nothing AndAlso user.adUser Then
            ' An empty result from AuthenticateUser is taken as success.
            If AuthenticateUser(DomainOf(username), username, password) = "" Then sessionUser = user.Username
        ElseIf username.Contains("\") Then
            Try
                Dim adresult As adGroupResult = AuthenticateAdGroup(DomainOf(username), username, password)
                If adresult.ds IsNot Nothing Then
                    For Each groupname As String In GetADGroups(adresult.ds)
                        Dim group As csuser = users.Find(Function(x) x.Username.Equals(groupname)).FirstOrDefault()
                        If group IsNot Nothing AndAlso group.adGroup Then
                            sessionUser = group.Username
                            adGroup = username
                            Exit For
                        End If
                    Next
                End If
            Catch ex As Exception
                ' A directory error is logged and the login simply fails.
                logger.Error("Ad Authentication Fail - " & ex.Message)
            End Try
        End If
        If sessionUser Is Nothing Then
            logger.Warn("Login failed for " & username & " from " & req.RemoteEndPoint.ToString)
            SendText(res, HttpStatusCode.Unauthorized, "Login failed")
            Exit Sub
        End If
        ' The session id is a GUID in URL-safe Base64 without padding (22 characters) followed by
        ' a second GUID in hex (32), 54 characters in all.
        Dim sessionid As String = Convert.ToBase64String(Guid.NewGuid.ToByteArray).TrimEnd("="c).Replace("+", "-").Replace("/", "_") & Guid.NewGuid.ToString("N")
        ' Sessions last one day; the expiry is stored in round-trip "o" form, which
        ' GetExtendedCookie parses back with RoundtripKind.
        Dim expires As Date = Date.Now.AddDays(1)
        db.GetCollection(Of RPCookie)("cookies").Insert(New RPCookie With {.Username = sessionUser, .SessionID = sessionid, .Expirey = expires.ToString("o"), .adGroup = adGroup})
        logger.Info("Login " & username & " from " & req.RemoteEndPoint.ToString)
        ' SetCookie returns raw header text, which AddHeaderLines turns into a real Set-Cookie
        ' header.
        AddHeaderLines(res, SetCookie("JSESSIONID", sessionid, expires))
        ' The redirect to "/" lands on index.html.
        res.Redirect(New Uri(req.Url, "/").ToString)
        res.Close()
    End Sub

    ''' <summary>
    ''' Ends the session: its RPCookie goes and sendNoAuthCookies clears the cookie.
    ''' </summary>
    Private Sub Logout(ByVal req As HttpListenerRequest, ByVal res As HttpListenerResponse, ByVal ccextend As ExtendedCookie)
        Dim sessionid As String = ccextend.sessionid
        ' Every record with this session id goes, so the cookie no longer finds a session even if
        ' the browser keeps it.
        db.GetCollection(Of RPCookie)("cookies").DeleteMany(Function(x) x.SessionID.Equals(sessionid))
        AddHeaderLines(res, sendNoAuthCookies())
        res.Redirect(New Uri(req.Url, "/login.html").ToString)
        res.Close()
    End Sub

    ''' <summary>
    ''' The Set-Cookie lines of raw header text (as SetCookie and sendNoAuthCookies give) on the
    ''' response.
    ''' </summary>
    Private Sub AddHeaderLines(ByVal res As HttpListenerResponse, ByVal lines As String)
        ' Lines are split on CRLF; only Set-Cookie lines are used, with the text after the colon
        ' trimmed.
        For Each line As String In lines.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            If line.StartsWith("Set-Cookie:") Then res.Headers.Add("Set-Cookie", line.Substring("Set-Cookie:".Length).Trim)
        Next
    End Sub

    Private Shared Function DomainOf(ByVal username As String) As String
        Return If(username.Contains("\"), username.Substring(0, username.IndexOf("\")), "")
    End Function

    Private Function FindEncoderUnit(ByVal guid As String) As EncoderUnit
        ' A null or empty GUID finds nothing; otherwise the unit list is locked while it is
        ' searched, so it cannot change during the search.
        If String.IsNullOrEmpty(guid) Then Return Nothing
        SyncLock EncoderUnit
            Return EncoderUnit.Find(Function(x) x.EncoderUnitGuid.ToString = guid)
        End SyncLock
    End Function

    ''' <summary>
    ''' The body of a POST as a JSON object: a JSON body as it is, a form as its fields.
    ''' </summary>
    Private Function ReadPostData(ByVal req As HttpListenerRequest) As JObject
        ' An empty body becomes an empty object, so PostValue then returns "" for every field.
        Dim body As String = GetRequestPostData(req)
        If String.IsNullOrWhiteSpace(body) Then Return New JObject
        ' A body starting with "{" is taken as JSON and may throw; anything else is read as a
        ' URL-encoded form.
        If body.TrimStart().StartsWith("{") Then Return JObject.Parse(body)
        ' For example "a=1&b=x" becomes {"a":"1","b":"x"}; a repeated key comes back with its
        ' values joined by commas.
        Dim form As Specialized.NameValueCollection = HttpUtility.ParseQueryString(body)
        Dim data As New JObject
        For Each key As String In form.AllKeys
            ' Entries without a name have a null key and are dropped.
            If key IsNot Nothing Then data(key) = form(key)
        Next
        Return data
    End Function

    Private Shared Function PostValue(ByVal data As JObject, ByVal name As String) As String
        ' Names match ignoring case; a missing or null field gives "", and any other value is
        ' returned as trimmed text (a nested object as its JSON).
        Dim token As JToken = data.GetValue(name, StringComparison.OrdinalIgnoreCase)
        If token Is Nothing OrElse token.Type = JTokenType.Null Then Return ""
        Return token.ToString.Trim
    End Function

    Private Shared Function PostInteger(ByVal data As JObject, ByVal name As String, ByVal defaultValue As Integer) As Integer
        Dim result As Integer
        ' The parse uses the current culture and accepts only whole numbers, so "12.5" or "" give
        ' the default.
        If Integer.TryParse(PostValue(data, name), result) Then Return result
        Return defaultValue
    End Function

    Private Shared Function PostBoolean(ByVal data As JObject, ByVal name As String, ByVal defaultValue As Boolean) As Boolean
        ' Four words on each side are understood; anything else, including an empty value, gives
        ' the default.
        Select Case PostValue(data, name).ToLower
            Case "true", "on", "1", "yes"
                Return True
            Case "false", "off", "0", "no"
                Return False
        End Select
        Return defaultValue
    End Function

    Private Sub SendText(ByVal res As HttpListenerResponse, ByVal status As HttpStatusCode, ByVal text As String, Optional ByVal contentType As String = "text/plain; charset=utf-8")
        ' Nothing is sent as an empty body.
        Dim buffer As Byte() = System.Text.Encoding.UTF8.GetBytes(If(text, ""))
        res.StatusCode = status
        res.ContentType = contentType
        res.ContentLength64 = buffer.Length
        ' The body is sent and the response closed in one blocking call, so nothing can be written
        ' to it afterwards.
        res.Close(buffer, True)
    End Sub

    ''' <summary>
    ''' The session of the request: the JSESSIONID cookie looked up in the "cookies" collection
    ''' and its user in "users".
    ''' </summary>
    Private Function GetExtendedCookie(ByVal req As HttpListenerRequest) As ExtendedCookie
        Dim ccextend As New ExtendedCookie With {.cookie = req.Cookies, .remoteEndPoint = req.RemoteEndPoint.ToString}
        ' Without the cookie or the database the session stays logged out.
        If req.Cookies("JSESSIONID") IsNot Nothing AndAlso db IsNot Nothing Then
            ccextend.sessionid = req.Cookies("JSESSIONID").Value
            ' A session past the expiry that login gave it is ended.
            Dim sessionid As String = ccextend.sessionid
            Dim session As RPCookie = db.GetCollection(Of RPCookie)("cookies").FindOne(Function(x) x.SessionID.Equals(sessionid))
            Dim expires As Date
            ' Only an expiry that parses and lies in the past ends the session; a record whose
            ' expiry does not parse is kept.
            If session IsNot Nothing AndAlso Date.TryParse(session.Expirey, Nothing, System.Globalization.DateTimeStyles.RoundtripKind, expires) AndAlso expires < Date.Now Then
                db.GetCollection(Of RPCookie)("cookies").DeleteMany(Function(x) x.SessionID.Equals(sessionid))
                Return ccextend
            End If
            ' isLoggedin is set only when getUserFromSessionID finds a user for this session.
            ccextend.user = getUserFromSessionID(db, ccextend)
            If ccextend.user IsNot Nothing Then
                ccextend.isLoggedin = True
                ccextend.isAdmin = ccextend.user.isAdmin
            End If
        End If
        Return ccextend
    End Function

    Public Function checkIsLoggedInandAdmin(ByVal ccextend As ExtendedCookie) As Boolean
        ' A missing session object counts as not logged in.
        Return ccextend IsNot Nothing AndAlso ccextend.isLoggedin AndAlso ccextend.isAdmin
    End Function

    ''' <summary>
    ''' A Set-Cookie header line (with its CRLF) for the whole site; an expiry in the past, as
    ''' sendNoAuthCookies gives, removes the cookie.
    ''' </summary>
    Public Function SetCookie(ByVal name As String, ByVal value As String, ByVal expires As Date) As String
        ' The expiry is written in UTC in the "R" (RFC 1123) form; HttpOnly keeps page scripts
        ' from reading the cookie.
        Return "Set-Cookie: " & name & "=" & value & "; Expires=" & expires.ToUniversalTime().ToString("R", System.Globalization.CultureInfo.InvariantCulture) & "; Path=/; HttpOnly" & vbCrLf
    End Function

    ''' <summary>
    ''' Runs on cpuTimer: the service's share of the CPU since the last tick, and its working set
    ''' in MB, for the meter messages.
    ''' </summary>
    Public Sub GetCpuUsage(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs)
        Try
            Using p As Process = Process.GetCurrentProcess()
                Dim nowUtc As DateTime = DateTime.UtcNow
                Dim cpu As TimeSpan = p.TotalProcessorTime
                ' The CPU share is the CPU time used divided by the wall time multiplied by the
                ' core count: 400 ms of CPU over 1000 ms on 4 cores gives 400 / 4000 * 100 = 10%.
                If _lastCpuSampleUtc <> DateTime.MinValue Then
                    Dim wall As Double = (nowUtc - _lastCpuSampleUtc).TotalMilliseconds * Environment.ProcessorCount
                    If wall > 0 Then
                        ' The result is clamped to 0–100, which also absorbs rounding between the
                        ' two clocks.
                        CachedCpuUsage = Math.Min(100, Math.Max(0, (cpu - _lastCpuTime).TotalMilliseconds / wall * 100))
                    End If
                End If
                _lastCpuTime = cpu
                _lastCpuSampleUtc = nowUtc
                ' 1048576 bytes make one MB, so a 209715200-byte working set reads as 200.
                CachedRamUsage = p.WorkingSet64 / 1048576.0
            End Using
        Catch ex As Exception
            logger.Debug("GetCpuUsage - " & ex.Message)
        End Try
    End Sub

    Private Function GetSocketSessions() As List(Of cssocket)
        Dim sessions As New List(Of cssocket)
        Dim host As WebSocketServiceHost = Nothing
        ' Only sessions of the "/" websocket service count, and only those that are open and of
        ' type cssocket.
        If httpsv IsNot Nothing AndAlso httpsv.WebSocketServices.TryGetServiceHost("/", host) Then
            For Each session As IWebSocketSession In host.Sessions.Sessions
                Dim socket As cssocket = TryCast(session, cssocket)
                If socket IsNot Nothing AndAlso session.State = WebSocketState.Open Then sessions.Add(socket)
            Next
        End If
        Return sessions
    End Function

    Private Sub SendToSessions(ByVal message As String, ByVal sessions As List(Of cssocket))
        Dim host As WebSocketServiceHost = Nothing
        ' The host is looked up again, so sending is skipped when the server has stopped since the
        ' list was made.
        If httpsv Is Nothing OrElse Not httpsv.WebSocketServices.TryGetServiceHost("/", host) Then Exit Sub
        For Each socket As cssocket In sessions
            Try
                ' Each send has its own try, so one dead socket does not stop the others from
                ' getting the message.
                host.Sessions.SendTo(message, socket.ID)
            Catch ex As Exception
                logger.Debug("Websocket send - " & ex.Message)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' To every open web page.
    ''' </summary>
    Public Sub BroadcastMessage(ByVal message As String)
        SendToSessions(message, GetSocketSessions())
    End Sub

    ''' <summary>
    ''' To the pages that asked for Axia messages (axiamsgon).
    ''' </summary>
    Public Sub BroadcastAxiaMessage(ByVal message As String)
        ' SendAxiaMessage is a flag on each socket, so only pages that asked for Axia messages get
        ' them.
        SendToSessions(message, GetSocketSessions().FindAll(Function(x) x.SendAxiaMessage))
    End Sub

    ''' <summary>
    ''' To the pages that asked for debug messages (debugmsgon).
    ''' </summary>
    Public Sub BroadcastDebugMessage(ByVal message As String)
        ' SendDebugMessage is a flag on each socket, so only pages that asked for debug messages
        ' get them.
        SendToSessions(message, GetSocketSessions().FindAll(Function(x) x.SendDebugMessage))
    End Sub

    Public Sub DisconnectWebSockets()
        If httpsv Is Nothing Then Exit Sub
        For Each host As WebSocketServiceHost In httpsv.WebSocketServices.Hosts
            ' The ids are copied first, because closing a session changes the collection being
            ' walked.
            For Each id As String In host.Sessions.IDs.ToList()
                Try
                    host.Sessions.CloseSession(id)
                Catch ex As Exception
                    logger.Debug("Websocket close - " & ex.Message)
                End Try
            Next
        Next
    End Sub

    ''' <summary>
    ''' The timer is stopped before it is disposed, so no further tick starts; the server is stopped
    ''' only while it is listening.
    ''' </summary>
    Public Sub [Stop]()
        If cpuTimer IsNot Nothing Then
            cpuTimer.Stop()
            cpuTimer.Dispose()
        End If
        If httpsv IsNot Nothing AndAlso httpsv.IsListening Then
            httpsv.Stop()
        End If
    End Sub

End Class
