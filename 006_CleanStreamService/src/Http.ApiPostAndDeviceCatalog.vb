Option Compare Text
Option Strict Off

Imports System
Imports System.Text
Imports System.Collections.Specialized
Imports WebSocketSharp
Imports WebSocketSharp.Server
Imports WebSocketSharp.Net
Imports System.Web
Imports log4net
Imports Newtonsoft.Json.Linq
Imports System.Collections.Generic
Imports NAudio.Wave
Imports NAudio.CoreAudioApi
Imports CleanStreamPrototypes
Imports HLS

Partial Public Class Http


    '-----------------------------------------------API command processing!---------------------------------------------------------------

    Public Function ProcessApiPost(req As HttpListenerRequest, res As HttpListenerResponse)
        Dim buffer As Byte() = Nothing

        ' Every "/api" is removed, not only a leading one. Equals is an exact, case-sensitive
        ' comparison, so "/api/setmetadata" matches but the same path with a query string or
        ' trailing slash does not.
        Dim cmd As String = req.RawUrl.Replace("/api", "")
        If cmd.Equals("/token") Then
            ' An API client of the "apiusers" collection exchanges its id and secret for a token
            ' valid for one hour.
            Dim form As NameValueCollection = HttpUtility.ParseQueryString(If(GetRequestPostData(req), ""))
            Dim clientid As String = If(form("clientid"), "")
            Dim client As apiuser = db.GetCollection(Of apiuser)("apiusers").FindOne(Function(x) x.ClientID.Equals(clientid))
            If client Is Nothing OrElse Not client.Secret.Equals(form("secret")) Then
                res.StatusCode = HttpStatusCode.Unauthorized
                buffer = System.Text.Encoding.UTF8.GetBytes("Invalid client or secret")
            Else
                Dim token As New RPCookie With {.Username = client.ClientID, .SessionID = GetAccessToken(), .Expirey = DateTime.UtcNow.AddHours(1).ToString("o"), .Read = client.Read, .Write = client.Write}
                db.GetCollection(Of RPCookie)("apitokens").Insert(token)
                res.StatusCode = HttpStatusCode.OK
                res.ContentType = "application/json"
                buffer = System.Text.Encoding.UTF8.GetBytes(New JObject(New JProperty("access_token", token.SessionID), New JProperty("token_type", "Bearer"),
                                                                    New JProperty("expiry", 3600), New JProperty("expire_on", token.Expirey)).ToString)
            End If

        ElseIf cmd.Equals("/addclientkey") OrElse cmd.Equals("/deleteclientkey") Then
            ' The client keys of the settings page: an administrator's session cookie, not a token.
            Dim form As NameValueCollection = HttpUtility.ParseQueryString(If(GetRequestPostData(req), ""))
            Dim clientid As String = form("clientid")
            Dim apiusers = db.GetCollection(Of apiuser)("apiusers")
            If Not checkIsLoggedInandAdmin(GetExtendedCookie(req)) Then
                res.StatusCode = HttpStatusCode.Unauthorized
                buffer = System.Text.Encoding.UTF8.GetBytes("Not logged in as administrator")
            ElseIf String.IsNullOrEmpty(clientid) Then
                res.StatusCode = HttpStatusCode.BadRequest
                buffer = System.Text.Encoding.UTF8.GetBytes("Missing clientid")
            ElseIf cmd.Equals("/deleteclientkey") Then
                apiusers.DeleteMany(Function(x) x.ClientID.Equals(clientid))
                res.StatusCode = HttpStatusCode.OK
                buffer = System.Text.Encoding.UTF8.GetBytes("Client Key Deleted")
            ElseIf apiusers.Exists(Function(x) x.ClientID.Equals(clientid)) Then
                res.StatusCode = HttpStatusCode.BadRequest
                buffer = System.Text.Encoding.UTF8.GetBytes("Client ID exists")
            Else
                ' A right is granted by "true" or "on" (a ticked checkbox).
                Dim client As New apiuser With {.ClientID = clientid, .Secret = GetApiSecret(),
                    .Read = form("read") = "true" OrElse form("read") = "on", .Write = form("write") = "true" OrElse form("write") = "on"}
                apiusers.Insert(client)
                res.StatusCode = HttpStatusCode.OK
                res.ContentType = "application/json"
                buffer = System.Text.Encoding.UTF8.GetBytes(New JObject(New JProperty("ClientID", client.ClientID), New JProperty("Secret", client.Secret),
                                                                    New JProperty("Read", client.Read), New JProperty("Write", client.Write)).ToString)
            End If

        ElseIf Not CheckApiToken(req, True) Then
            res.StatusCode = HttpStatusCode.Unauthorized
            buffer = System.Text.Encoding.UTF8.GetBytes("Bearer token missing, expired or lacks Write")

        ElseIf cmd.Equals("/packagercontrol") Then

            Dim postData = GetRequestPostData(req)

            Dim form As NameValueCollection = Nothing
            If Not postData Is Nothing Then
                form = HttpUtility.ParseQueryString(postData)
            End If

            ' In VB, Nothing = "" is True, so a missing id fails this test the same way an empty
            ' one does. AndAlso also keeps form from being indexed when there was no body.
            If (Not postData Is Nothing) AndAlso (Not form("id") = "") AndAlso (Not form("enabled") Is Nothing) Then


                ' Id is a number, so the posted id text is converted to a number to compare it.
                ' The first matching packager wins.
                Dim packager = service.luaEngine.GetPackagers().Find(Function(x) x.Id = form("id"))

                If Not packager Is Nothing Then
                    ' With Option Strict Off the text is converted to Boolean at run time: "true",
                    ' "false" and numeric text convert, and anything else throws
                    ' InvalidCastException.
                    If form("enabled") Then
                        packager.Play()
                    Else
                        packager.Stop()
                    End If


                    res.StatusCode = HttpStatusCode.OK
                    buffer = System.Text.Encoding.UTF8.GetBytes("Packager Control Update")

                Else

                    res.StatusCode = HttpStatusCode.BadRequest
                    buffer = System.Text.Encoding.UTF8.GetBytes("Packager Not Found")

                End If

            Else
                res.StatusCode = HttpStatusCode.BadRequest
                buffer = System.Text.Encoding.UTF8.GetBytes("Bad PackagerControl Parameters")
            End If

        ElseIf cmd.Equals("/setmetadata") Then

            Dim postData = GetRequestPostData(req)
            Dim form As NameValueCollection = Nothing
            If Not postData Is Nothing Then
                form = HttpUtility.ParseQueryString(postData)
            End If

            If (Not postData Is Nothing) AndAlso (Not form("id") = "") AndAlso (Not form("key") Is Nothing) AndAlso (Not form("value") Is Nothing) Then
                Dim packager = service.luaEngine.GetPackagers().Find(Function(x) x.Id = form("id"))
                If Not packager Is Nothing Then
                    packager.SetMetadata(form("key"), form("value"))
                    res.StatusCode = HttpStatusCode.OK
                    buffer = System.Text.Encoding.UTF8.GetBytes("Meta Data Set Succesfully")
                Else
                    res.StatusCode = HttpStatusCode.BadRequest
                    buffer = System.Text.Encoding.UTF8.GetBytes("Packager Not Found")
                End If
            Else
                res.StatusCode = HttpStatusCode.BadRequest
                buffer = System.Text.Encoding.UTF8.GetBytes("Bad SetMetaData Parameters")
            End If

        End If

        ' When the command is unknown, buffer stays Nothing. The response then closes with an empty
        ' body and whatever status was already set.
        If Not buffer Is Nothing Then
            res.ContentLength64 = buffer.Length
            ' ContentLength64 is set before the body is written, and the True argument makes the
            ' write block until it completes.
            res.Close(buffer, True)

        Else
            res.ContentLength64 = 0
            res.Close()


        End If

    End Function

    Private Function ParseEncoderCorrections(args As JArray, valueIndex As Integer) As Dictionary(Of String, Double)

        Dim values = New Dictionary(Of String, Double)()

        ' Never returns Nothing: a missing index or a non-object value gives an empty dictionary.
        If args Is Nothing OrElse args.Count <= valueIndex Then
            Return values
        End If

        Dim obj = TryCast(args(valueIndex), JObject)
        If obj Is Nothing Then
            Return values
        End If

        ' A property whose value cannot convert to Double is skipped silently, so one bad entry
        ' does not reject the rest.
        For Each prop As JProperty In obj.Properties()
            Try
                values(prop.Name) = prop.Value.Value(Of Double)()
            Catch
            End Try
        Next

        Return values

    End Function

    ' ParseSchedules reads a JSON array of schedule rule objects from args(valueIndex).
    ' Each element is converted into a ManifestOffsetSchedule and validated. The function
    ' returns Nothing when the array is missing, and throws on malformed or invalid input so
    ' the caller can reject the whole save with a clear message rather than silently dropping
    ' rules.
    Private Function ParseSchedules(args As JArray, valueIndex As Integer) As List(Of ManifestOffsetSchedule)

        If args Is Nothing OrElse args.Count <= valueIndex Then
            Return Nothing
        End If

        Dim arr = TryCast(args(valueIndex), JArray)
        ' An empty array gives an empty list. Only a missing index or a non-array value gives
        ' Nothing.
        If arr Is Nothing Then
            Return Nothing
        End If

        ' The limit is checked before any rule is parsed. Rule numbers in the messages are
        ' 1-based.
        If arr.Count > 12 Then
            Throw New Exception("Too many schedule rules (maximum 12)")
        End If

        Dim schedules As New List(Of ManifestOffsetSchedule)()
        Dim dateTimeKeys As New HashSet(Of String)()

        For i As Integer = 0 To arr.Count - 1
            Dim obj = TryCast(arr(i), JObject)
            If obj Is Nothing Then
                Throw New Exception("Schedule rule " & CStr(i + 1) & " is not an object")
            End If

            Dim entry As New ManifestOffsetSchedule()
            ' A missing key reads as 0 rather than throwing, so IsValid decides whether 0 is
            ' accepted. A value that cannot convert to Integer throws.
            entry.Month = obj.Value(Of Integer)("month")
            entry.Week = obj.Value(Of Integer)("week")
            entry.DayOfWeek = obj.Value(Of Integer)("dayofweek")
            entry.Hour = obj.Value(Of Integer)("hour")
            entry.Minute = obj.Value(Of Integer)("minute")
            entry.OffsetSeconds = obj.Value(Of Integer)("offsetseconds")

            Dim message As String = Nothing
            If Not entry.IsValid(message) Then
                Throw New Exception("Schedule rule " & CStr(i + 1) & ": " & message)
            End If


            ' The key leaves out OffsetSeconds, so two rules at the same month, week, day and time
            ' are rejected even when their offsets differ. Minutes are not zero-padded: month 3,
            ' week 2, day 0 at 2:30 gives "3|2|0|2:30".
            Dim dateTimeKey As String = entry.Month & "|" & entry.Week & "|" & entry.DayOfWeek & "|" & entry.Hour & ":" & entry.Minute
            If Not dateTimeKeys.Add(dateTimeKey) Then
                Throw New Exception("Schedule rule " & CStr(i + 1) & " duplicates another rule's date and time")
            End If

            schedules.Add(entry)
        Next

        Return schedules

    End Function

    ' ParseScheduleTimeZone reads the optional schedule timezone id (Windows-style id such as
    ' "Eastern Standard Time"). An empty value is returned as "".
    ' Any non-empty value is validated against Windows' time zone catalogue so a typo surfaces
    ' as an error at save time.
    Private Function ParseScheduleTimeZone(args As JArray, valueIndex As Integer) As String

        ' A missing index gives Nothing, while a null, non-scalar or blank value gives "". The two
        ' results are distinct.
        If args Is Nothing OrElse args.Count <= valueIndex Then
            Return Nothing
        End If

        Dim val = TryCast(args(valueIndex), JValue)
        If val Is Nothing OrElse val.Value Is Nothing Then
            Return ""
        End If

        Dim id As String = val.Value.ToString().Trim()
        If id.Length = 0 Then
            Return ""
        End If

        Try
            ' Any exception from the lookup, whatever its type, is rethrown with the same message.
            ' The trimmed id is what gets returned.
            TimeZoneInfo.FindSystemTimeZoneById(id)
        Catch ex As Exception
            Throw New Exception("Unknown schedule timezone id '" & id & "'")
        End Try

        Return id


    End Function

    Function sendNoAuthCookies() As String

        Dim response As String = ""
        response = response & "HTTP/1.0 200 OK" & vbCrLf
        response = response & "Content-type: " & "text/html" & vbCrLf

        response = response & SetCookie("JSESSIONID", "", Date.MinValue)

        Return response


    End Function

    ' Cache the (moderately expensive) WaveIn/WaveOut enumeration over a short window
    ' so repeated requests don't repeatedly do full device enumeration.

    ' Returns a JSON blob combining the WaveIn/WaveOut/WASAPI/ASIO device lists with the
    ' server network interface list.
    Public Function BuildAudioDeviceCatalog(forceRefresh As Boolean) As String
        ' Enumeration runs while holding the lock. Concurrent callers therefore wait and then get
        ' the newly cached string instead of enumerating again.
        SyncLock _audioCatalogLock
            ' Example: a catalog built at 12:00:00 is returned from cache to a call at 12:00:09,
            ' but a call at 12:00:10 rebuilds it because the comparison is strict. forceRefresh
            ' skips only this read, and its rebuilt result still replaces the cache.
            If (Not forceRefresh) AndAlso _audioCatalogCache IsNot Nothing AndAlso
                Date.UtcNow.Subtract(_audioCatalogCacheUtc).TotalSeconds < AudioCatalogTtlSeconds Then
                Return _audioCatalogCache
            End If

            ' No section lets an exception escape. Each failure is stored as an error field next
            ' to a list that may be empty or partial.
            Dim root As New JObject()

            ' WaveIn / WaveOut enumeration is kept in a try/catch per-device so a single
            ' misbehaving driver doesn't blank the whole report.
            Dim waveInList As New JArray()
            Try
                ' A failure reading DeviceCount is caught by the outer Try. A failure on one
                ' device adds an entry with its index and the message, so indices still match
                ' device numbers.
                For i As Integer = 0 To WaveIn.DeviceCount - 1
                    Try
                        Dim caps As WaveInCapabilities = WaveIn.GetCapabilities(i)
                        waveInList.Add(New JObject(
                            New JProperty("index", i),
                            New JProperty("productName", If(caps.ProductName, "")),
                            New JProperty("channels", caps.Channels)
                        ))
                    Catch ex As Exception
                        waveInList.Add(New JObject(
                            New JProperty("index", i),
                            New JProperty("error", ex.Message)
                        ))
                    End Try
                Next
            Catch ex As Exception
                root("waveInError") = ex.Message
            End Try
            root("waveIn") = waveInList

            Dim waveOutList As New JArray()
            Try
                For i As Integer = 0 To WaveOut.DeviceCount - 1
                    Try
                        Dim caps As WaveOutCapabilities = WaveOut.GetCapabilities(i)
                        waveOutList.Add(New JObject(
                            New JProperty("index", i),
                            New JProperty("productName", If(caps.ProductName, "")),
                            New JProperty("channels", caps.Channels)
                        ))
                    Catch ex As Exception
                        waveOutList.Add(New JObject(
                            New JProperty("index", i),
                            New JProperty("error", ex.Message)
                        ))
                    End Try
                Next
            Catch ex As Exception
                root("waveOutError") = ex.Message
            End Try
            root("waveOut") = waveOutList

            ' WASAPI enumeration: recording and playback endpoints are kept in separate lists.
            Dim wasapiIn As New JArray()
            Dim wasapiOut As New JArray()
            Try
                Dim enumerator As New MMDeviceEnumerator()
                For Each d In enumerator.EnumerateAudioEndPoints(DataFlow.Capture, DeviceState.Active)
                    wasapiIn.Add(New JObject(
                        New JProperty("friendlyName", d.FriendlyName),
                        New JProperty("id", d.ID)
                    ))
                Next
                For Each d In enumerator.EnumerateAudioEndPoints(DataFlow.Render, DeviceState.Active)
                    wasapiOut.Add(New JObject(
                        New JProperty("friendlyName", d.FriendlyName),
                        New JProperty("id", d.ID)
                    ))
                Next
            Catch ex As Exception
                root("wasapiError") = ex.Message
            End Try
            root("wasapiIn") = wasapiIn
            root("wasapiOut") = wasapiOut

            ' ASIO driver list plus the per-driver input and output channels, when the ASIO
            ' output is loaded.
            Dim asioObj As New JObject()
            Try
                ' A Nothing service throws here and is reported as asio.error. The drivers,
                ' inputs and outputs fields appear only when the ASIO output is loaded.
                asioObj("loaded") = (service._asioout IsNot Nothing)
                If service._asioout IsNot Nothing Then
                    Dim driversArr As New JArray()
                    If service._asioout.asioDrivers IsNot Nothing Then
                        For Each d As String In service._asioout.asioDrivers
                            driversArr.Add(d)
                        Next
                    End If
                    asioObj("drivers") = driversArr

                    Dim inputsObj As New JObject()
                    If service._asioout.inputs IsNot Nothing Then
                        For Each kv As KeyValuePair(Of String, List(Of WaveOutOptions)) In service._asioout.inputs
                            Dim arr As New JArray()
                            For Each o As WaveOutOptions In kv.Value
                                arr.Add(New JObject(
                                    New JProperty("id", o.ID),
                                    New JProperty("friendlyName", o.FriendlyName)
                                ))
                            Next
                            inputsObj(kv.Key) = arr
                        Next
                    End If
                    asioObj("inputs") = inputsObj

                    Dim outputsObj As New JObject()
                    If service._asioout.outputs IsNot Nothing Then
                        For Each kv As KeyValuePair(Of String, List(Of WaveOutOptions)) In service._asioout.outputs
                            Dim arr As New JArray()
                            For Each o As WaveOutOptions In kv.Value
                                arr.Add(New JObject(
                                    New JProperty("id", o.ID),
                                    New JProperty("friendlyName", o.FriendlyName)
                                ))
                            Next
                            outputsObj(kv.Key) = arr
                        Next
                    End If
                    asioObj("outputs") = outputsObj
                End If
            Catch ex As Exception
                asioObj("error") = ex.Message
            End Try
            root("asio") = asioObj

            ' Network interface list: IPv4 addresses of the operational interfaces only.
            ' "0.0.0.0" ("All Interfaces") always sits first so the list always has an
            ' entry even when no active interfaces are reported.
            Dim nics As New JArray()
            Try
                ' This entry is added before enumeration, so it stays even if
                ' GetAllNetworkInterfaces throws.
                nics.Add(New JObject(
                    New JProperty("address", "0.0.0.0"),
                    New JProperty("name", "All Interfaces")
                ))
                For Each nic As System.Net.NetworkInformation.NetworkInterface In System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                    If nic.OperationalStatus <> System.Net.NetworkInformation.OperationalStatus.Up Then
                        Continue For
                    End If
                    ' An interface with several IPv4 addresses yields one entry per address under
                    ' the same name. Loopback is not filtered out.
                    For Each addr As System.Net.NetworkInformation.UnicastIPAddressInformation In nic.GetIPProperties().UnicastAddresses
                        If addr.Address.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork Then
                            nics.Add(New JObject(
                                New JProperty("address", addr.Address.ToString()),
                                New JProperty("name", nic.Name)
                            ))
                        End If
                    Next
                Next
            Catch ex As Exception
                root("networkInterfacesError") = ex.Message
            End Try
            root("networkInterfaces") = nics

            ' Envelope fields so callers can see when the data was generated and how long
            ' it is cached.
            root("generatedUtc") = Date.UtcNow.ToString("o")
            root("cacheTtlSeconds") = AudioCatalogTtlSeconds

            _audioCatalogCache = root.ToString(Newtonsoft.Json.Formatting.Indented)
            ' The stamp is taken after enumeration, so the 10 s window runs from the end of the
            ' build and is slightly later than generatedUtc. Results that contain error fields are
            ' cached like any other.
            _audioCatalogCacheUtc = Date.UtcNow
            Return _audioCatalogCache
        End SyncLock
    End Function

    ' Drops the cached device catalog so the next request returns freshly enumerated data.
    Public Sub InvalidateAudioDeviceCatalog()
        ' Taking the same lock makes an invalidation wait for a build in progress and then discard
        ' its result, so data enumerated before this call is not kept.
        SyncLock _audioCatalogLock
            _audioCatalogCache = Nothing
            _audioCatalogCacheUtc = Date.MinValue
            ' The legacy device lists cache is cleared together with the catalog cache.
            _legacyDeviceListsCache = Nothing
            _legacyDeviceListsCacheUtc = Date.MinValue
        End SyncLock
    End Sub

End Class
