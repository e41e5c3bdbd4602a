Option Compare Text

Imports System.IO
Imports WebSocketSharp.Net
Imports Newtonsoft.Json.Linq

''' <summary>
''' What the HTTP Lua receiver hands a script with a POST to /lua: the path, query and content
''' type of the request (the body is the data).
''' </summary>
Public Class LuaHttpPost
    Public Property Path As String
    Public Property Query As String
    Public Property ContentType As String
End Class

Partial Public Class Http

    ''' <summary>
    ''' POST /lua[/...]: the body goes to the Lua scripts as data of the HTTP receiver (through
    ''' LuaCallBack). A logged-in session or a bearer token with Write is needed.
    ''' </summary>
    Public Sub ProcessLuaPost(ByVal req As HttpListenerRequest, ByVal res As HttpListenerResponse)
        If Not GetExtendedCookie(req).isLoggedin AndAlso Not CheckApiToken(req, True) Then
            SendText(res, HttpStatusCode.Unauthorized, "Not logged in")
            Exit Sub
        End If
        Dim data As Byte()
        Using ms As New MemoryStream
            If req.HasEntityBody Then req.InputStream.CopyTo(ms)
            data = ms.ToArray()
        End Using
        Dim body As New LuaHttpPost With {.Path = req.Url.AbsolutePath, .Query = req.Url.Query, .ContentType = req.ContentType}
        RaiseEvent LuaCallBack(body, req.RemoteEndPoint.Address.ToString, data.Length, req.RemoteEndPoint.Port, data)
        SendText(res, HttpStatusCode.OK, "OK")
    End Sub

    ''' <summary>
    ''' The settings page's Lua scripts: added to, changed in or removed from the engine and the
    ''' "luascripts" collection of the database (loaded again at start). "" when done, otherwise
    ''' the error text; Nothing for another path.
    ''' </summary>
    Private Function ProcessLuaScriptPost(ByVal path As String, ByVal data As JObject) As String
        Dim scripts As LiteDB.ILiteCollection(Of LuaEngine.ScriptState) = db.GetCollection(Of LuaEngine.ScriptState)("luascripts")
        Dim engine As LuaEngine.Engine = service.luaEngine
        Select Case path.ToLower
            Case "/addluascript", "/updateluascript"
                Dim old As LuaEngine.ScriptState = Nothing
                If path.ToLower = "/updateluascript" Then
                    old = engine.GetScripts().Find(Function(x) x.Id = PostInteger(data, "id", -1))
                    If old Is Nothing Then Return "Script not found"
                End If
                Dim script As New LuaEngine.ScriptState With {
                    .Id = If(old Is Nothing, -1, old.Id),
                    .Name = If(PostValue(data, "name") <> "" OrElse old Is Nothing, PostValue(data, "name"), old.Name),
                    .FunctionName = If(PostValue(data, "functionName") <> "" OrElse old Is Nothing, PostValue(data, "functionName"), old.FunctionName),
                    .Script = If(PostValue(data, "script") <> "" OrElse old Is Nothing, PostValue(data, "script"), old.Script),
                    .DataReceiverId = PostInteger(data, "dataReceiverId", If(old Is Nothing, -1, old.DataReceiverId)),
                    .Enabled = PostBoolean(data, "enabled", old Is Nothing OrElse old.Enabled),
                    .Callback = If(old Is Nothing, LuaEngine.AvailableCallbacks.DataReceivedUtf8, old.Callback)}
                If script.FunctionName = "" Then Return "A script needs a function name"
                If PostValue(data, "callback") <> "" AndAlso Not [Enum].TryParse(PostValue(data, "callback"), True, script.Callback) Then Return "Unknown callback"
                If old IsNot Nothing Then engine.RemoveScript(old.Id)
                Try
                    engine.AddScript(script)
                Catch ex As Exception
                    ' A change the engine refuses leaves the script as it was.
                    If old IsNot Nothing Then engine.AddScript(old)
                    Return ex.Message
                End Try
                scripts.Upsert(script)
            Case "/deleteluascript"
                Dim id As Integer = PostInteger(data, "id", -1)
                If engine.GetScripts().Find(Function(x) x.Id = id) Is Nothing Then Return "Script not found"
                engine.RemoveScript(id)
                scripts.Delete(id)
            Case Else
                Return Nothing
        End Select
        Return ""
    End Function

    ''' <summary>
    ''' The unit's time-shifted manifests (encoderGuid, name, offsetSeconds, windowSize,
    ''' offsetCorrectionSeconds, encoderCorrections {variant: seconds}, schedules [{month, week,
    ''' dayofweek, hour, minute, offsetseconds}], scheduleTimeZone): "OK ..." when changed, the error
    ''' otherwise, Nothing for another path. They need the unit's delayed-manifest licence.
    ''' </summary>
    Private Function ProcessTimeShiftPost(ByVal path As String, ByVal eu As EncoderUnit, ByVal data As JObject) As String
        Select Case path.ToLower
            Case "/addtimeshiftedmanifest", "/updatetimeshiftedmanifest", "/removetimeshiftedmanifest"
            Case Else
                Return Nothing
        End Select
        If eu.HLSPackageManager Is Nothing Then Return "The unit has no HLS packager"
        Dim name As String = PostValue(data, "name")
        If name = "" Then Return "A time-shifted manifest needs a name"
        If path.ToLower = "/removetimeshiftedmanifest" Then
            If Not eu.HLSPackageManager.TimeShiftedManifests.Exists(Function(x) x.Name = name) Then Return "Time-shifted manifest not found"
            eu.HLSPackageManager.RemoveTimeShiftedManifest(name)
            Return "OK Removed"
        End If
        If Not eu.DelayedManifestLicensed Then Return "Time-shifted manifests are not licensed for this unit"
        Dim old As HLS.TimeShiftedManifestConfig = eu.HLSPackageManager.TimeShiftedManifests.Find(Function(x) x.Name = name)
        ' The three parsers read their value at an index of one array; a form posts them as JSON text.
        Dim args As New JArray
        For Each field As String In {"encoderCorrections", "schedules", "scheduleTimeZone"}
            Dim token As JToken = data.GetValue(field, StringComparison.OrdinalIgnoreCase)
            If token IsNot Nothing AndAlso token.Type = JTokenType.String AndAlso (CStr(token).TrimStart.StartsWith("[") OrElse CStr(token).TrimStart.StartsWith("{")) Then token = JToken.Parse(CStr(token))
            args.Add(If(token, JValue.CreateNull()))
        Next
        Dim corrections As Dictionary(Of String, Double) = If(args(0).Type = JTokenType.Null, Nothing, ParseEncoderCorrections(args, 0))
        Dim schedules As List(Of HLS.ManifestOffsetSchedule)
        Dim zone As String
        Try
            schedules = ParseSchedules(args, 1)
            zone = If(args(2).Type = JTokenType.Null AndAlso old IsNot Nothing, Nothing, ParseScheduleTimeZone(args, 2))
        Catch ex As Exception
            Return ex.Message
        End Try
        Dim offset As TimeSpan = TimeSpan.FromSeconds(PostDouble(data, "offsetSeconds", If(old Is Nothing, 0, old.Offset.TotalSeconds)))
        Dim windowSize As Integer = PostInteger(data, "windowSize", If(old Is Nothing, -1, old.WindowSize))
        Dim correction As TimeSpan = TimeSpan.FromSeconds(PostDouble(data, "offsetCorrectionSeconds", If(old Is Nothing, 0, old.OffsetCorrection.TotalSeconds)))
        Try
            If path.ToLower = "/addtimeshiftedmanifest" Then
                eu.HLSPackageManager.AddTimeShiftedManifest(name, offset, windowSize, correction, corrections, schedules, Nothing, zone)
                Return "OK Added"
            End If
            If old Is Nothing Then Return "Time-shifted manifest not found"
            eu.HLSPackageManager.UpdateTimeShiftedManifest(name, offset, windowSize, correction, corrections, schedules, zone)
            Return "OK Updated"
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Private Shared Function PostDouble(ByVal data As JObject, ByVal name As String, ByVal defaultValue As Double) As Double
        Dim result As Double
        If Double.TryParse(PostValue(data, name), Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, result) Then Return result
        Return defaultValue
    End Function

End Class
