' Serves the application's web front end, its websockets and a token-protected JSON API over a
' WebSocketSharp HttpServer. The constructor stores shared service objects, picks HTTP or HTTPS,
' wires ProcessGet and ProcessPost, mounts two websocket services, starts the server and then
' starts a five-second timer that calls GetCpuUsage. ProcessApiGet serves /openapi.json to anyone
' and then calls CheckApiToken, which looks up the bearer token and its client in the LiteDB
' collections "apitokens" and "apiusers" through db. Only after that check does it build encoder,
' packager or splice JSON. Every branch of ProcessApiGet only fills one byte buffer, and a single
' block at its end sends that buffer and closes the response. Under Option Compare Text, the = and
' <> operators on strings ignore case, so the id matches below are case-insensitive.
Option Compare Text
Imports System.Collections.Generic
Imports System.IO
Imports System.Collections.Specialized
Imports System.Web
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports System.Text
Imports System.Reflection
Imports System.Threading
Imports HtmlAgilityPack
Imports CleanStreamPrototypes

Imports WebSocketSharp.Server
Imports WebSocketSharp
Imports System.Net
Imports TelbezaLicensingLibrary
Imports System.Security.Cryptography.X509Certificates
Imports System.Security.Cryptography
Imports System.Security.Authentication
Imports CleanStreamService.PlayerHelpers

Imports HttpMultipartParser



Partial Public Class Http
    Public Shared Property ServiceControllerStatus
    'Cache the CPU usage to prevent overload
    Public Shared CachedCpuUsage As Double = 0
    Public Shared CachedRamUsage As Double = 0
    Private cpuTimer As System.Timers.Timer 'To query the system for cpu/ram usage
    Public db As LiteDB.LiteDatabase
    Public LameList As List(Of PlayerLameClass)
    Public settings As New RemoteServerSettings
    Public EncoderUnit As List(Of EncoderUnit)
    Public Event LuaCallBack As LuaCallBackEventHandler
    Public isLicenced As Boolean ' does this customer have a valid license?
    Public site As String
    Public debug As String
    Public port As Integer
    Public websocketport As Integer = 0
    Public logger As log4net.ILog
    Public Event AddNewPlayer As AddNewPlayerEventHandler
    Public Event DeletePlayer As DeletePlayerEventHandler
    Public Event SaveSettings As SaveSettingsEventHandler
    Public EmailServerSettings As EmailSettings
    Public EPLicence As Licence
    Public service As CleanStream
    Public axiagpio As AxiaGPIO
    Public Event AxiaUpdate As AxiaUpdateEventHandler
    Public useSsl As Boolean = False
    ''' <summary>
    ''' Shared across all instances, so each new Http overwrites the certificate for every instance.
    ''' </summary>
    Private Shared serverCertificate As X509Certificate2 = Nothing
    Dim httpsv As HttpServer = Nothing
    Public cssTheme As bootstrapTheme = bootstrapTheme.light
    Private _audioCatalogCache As String = Nothing
    Private _audioCatalogCacheUtc As DateTime = DateTime.MinValue
    Private ReadOnly _audioCatalogLock As New Object
    Private Const AudioCatalogTtlSeconds As Integer = 10
    Private _legacyDeviceListsCache As JObject = Nothing
    Private _legacyDeviceListsCacheUtc As DateTime = DateTime.MinValue
    ''' <summary>
    ''' Configures the whole server before Start and starts the CPU timer only after the server is
    ''' running. isLicenced is always set True here. CheckApiToken reads db, which this constructor
    ''' does not assign, so db must be set before an API request arrives.
    ''' </summary>
    Public Sub New(ByVal EncoderUnit As List(Of EncoderUnit), ByVal logger As log4net.ILog, port As Integer, ByRef lamelist As List(Of PlayerLameClass), ByRef email As EmailSettings,
                   ByRef service As CleanStream, ByRef axiagpio As AxiaGPIO, useSSL As Boolean, Optional cert As X509Certificate2 = Nothing)
        Me.EncoderUnit = EncoderUnit
        isLicenced = True
        Me.port = port
        Me.logger = logger
        Me.EmailServerSettings = email
        Me.LameList = lamelist
        Me.service = service
        Me.axiagpio = axiagpio
        Me.useSsl = useSSL
        serverCertificate = cert
        ' HTTPS is used only when SSL is requested and a certificate exists; for example, useSSL
        ' True with cert Nothing gives a plain HTTP server on the same port.
        If useSSL And serverCertificate IsNot Nothing Then
            httpsv = New HttpServer(port, True)
        Else
            httpsv = New HttpServer(port)
            useSSL = False
        End If
        Dim documentPath As String = AppDomain.CurrentDomain.BaseDirectory & "\www"
        httpsv.DocumentRootPath = documentPath
        AddHandler httpsv.OnGet, AddressOf ProcessGet
        AddHandler httpsv.OnPost, AddressOf ProcessPost

        ' The certificate is attached whenever one was passed, even on the plain HTTP path, and
        ' TLS 1.2 is the only protocol enabled.
        If serverCertificate IsNot Nothing Then
            httpsv.SslConfiguration.ServerCertificate = serverCertificate
            httpsv.SslConfiguration.EnabledSslProtocols = SslProtocols.Tls12
        End If
        ' The factory runs once per websocket session, so each session gets its own cssocket, and
        ' all of them share the same EncoderUnit list.
        httpsv.AddWebSocketService(Of cssocket)("/", Function() New cssocket(EncoderUnit))
        httpsv.AddWebSocketService(Of stsocket)("/websocket", Function() New stsocket With {
            .CookiesValidator = Function(req, res)
                                    For Each cookie As WebSocketSharp.Net.Cookie In req
                                        res.Add(cookie)
                                    Next

                                    Return True
                                End Function
        })
        httpsv.Start()
        ' AutoReset makes GetCpuUsage run every 5000 ms on a timer thread, not only once.
        cpuTimer = New System.Timers.Timer(5000)
        AddHandler cpuTimer.Elapsed, AddressOf GetCpuUsage
        cpuTimer.AutoReset = True
        cpuTimer.Start()
    End Sub

    ''' <summary>
    ''' Copies exactly length bytes, the Content-Length as text, from inputStream in chunks of up to
    ''' 4096 bytes. For "10000", the reads ask for 4096, 4096 and then 1808 bytes. A Nothing length
    ''' converts to 0 and gives an empty stream, while non-numeric or too-large text makes
    ''' Convert.ToInt32 throw. If a read returns 0 before all bytes have arrived, the method throws.
    ''' </summary>
    Public Function GetUploadDataFile(ByVal inputStream As Stream, length As String) As MemoryStream
        Dim returnStream As New MemoryStream
        ' This is not very efficient since the data passes through two streams,
        ' but since the files are small, this should ensure the input stream
        ' pointer is in a good position.

        Dim chunkSize As Integer = 4096
        Dim bytes_to_read As Integer = 0
        bytes_to_read = Convert.ToInt32(length)
        Dim buffer As Byte() = New [Byte](chunkSize - 1) {}
        Dim num_left As Integer = bytes_to_read
        While num_left > 0
            Console.WriteLine("starting Read, to_read={0}", num_left)
            ' Math.Min keeps the last read from taking bytes past the declared length, even if the
            ' stream holds more.
            Dim num_read As Integer = inputStream.Read(buffer, 0, Math.Min(chunkSize, num_left))
            Console.WriteLine("read finished, numread={0}", num_read)
            If num_read = 0 Then
                If num_left = 0 Then
                    Exit While
                Else
                    Throw New Exception("client disconnected during post")
                End If
            End If
            num_left -= num_read
            returnStream.Write(buffer, 0, num_read)
        End While

        ' The stream is rewound so that the caller reads from the first copied byte.
        returnStream.Seek(0, SeekOrigin.Begin)
        Return returnStream

    End Function
    ''' <summary>
    ''' Returns 64 bytes from the cryptographic generator as Base64, which is always 88 characters.
    ''' The declared return type is Object because there is no As clause.
    ''' </summary>
    Public Function GetApiSecret()
        Dim randomNumberGenerator As System.Security.Cryptography.RandomNumberGenerator = New RNGCryptoServiceProvider
        Dim randomAPIKey As Byte() = New Byte(63) {}
        randomNumberGenerator.GetBytes(randomAPIKey)
        Return Convert.ToBase64String(randomAPIKey)
    End Function
    ''' <summary>
    ''' Same scheme as GetApiSecret but with 256 bytes, so the token is 344 Base64 characters.
    ''' </summary>
    Public Function GetAccessToken()
        Dim randomNumberGenerator As System.Security.Cryptography.RandomNumberGenerator = New RNGCryptoServiceProvider
        Dim randomAccessToken As Byte() = New Byte(255) {}
        randomNumberGenerator.GetBytes(randomAccessToken)
        Return Convert.ToBase64String(randomAccessToken)
    End Function
    ''' <summary>
    ''' The request's "Authorization: Bearer" token was issued by /api/token, has not expired, and
    ''' its client still exists with Write (POST) or Read (GET).
    ''' </summary>
    Private Function CheckApiToken(ByVal req As WebSocketSharp.Net.HttpListenerRequest, ByVal write As Boolean) As Boolean
        Dim auth As String = req.Headers("Authorization")
        ' The scheme word is matched case-insensitively, but the single space after it is
        ' required.
        If auth Is Nothing OrElse Not auth.StartsWith("Bearer ", StringComparison.OrdinalIgnoreCase) Then Return False
        ' Skips the 7 characters of "Bearer " and trims, so extra spaces around the token are
        ' tolerated.
        Dim token As String = auth.Substring(7).Trim()
        ' The token must equal a stored SessionID exactly; the matching record's Username field
        ' holds the client id.
        Dim issued As RPCookie = db.GetCollection(Of RPCookie)("apitokens").FindOne(Function(x) x.SessionID.Equals(token))
        ' Expirey is parsed as round-trip text in the invariant culture and compared with UtcNow.
        ' Text that cannot be parsed throws instead of returning False.
        If issued Is Nothing OrElse DateTime.Parse(issued.Expirey, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.RoundtripKind) < DateTime.UtcNow Then Return False
        Dim clientid As String = issued.Username
        Dim client As apiuser = db.GetCollection(Of apiuser)("apiusers").FindOne(Function(x) x.ClientID.Equals(clientid))
        ' A deleted client fails the check even if its token has not expired; write chooses which
        ' flag is required.
        Return client IsNot Nothing AndAlso If(write, client.Write, client.Read)
    End Function
    ''' <summary>
    ''' Returns Nothing when there is no body; otherwise decodes the whole body with the request's
    ''' encoding. Disposing the reader also disposes InputStream, so the body can be read only once
    ''' per request.
    ''' </summary>
    Private Function GetRequestPostData(ByVal request As WebSocketSharp.Net.HttpListenerRequest) As String
        If (Not request.HasEntityBody) Then
            Return Nothing
        End If
        Using body As System.IO.Stream = request.InputStream ' here we have data
            Using reader As System.IO.StreamReader = New System.IO.StreamReader(body, request.ContentEncoding)
                Return reader.ReadToEnd()
            End Using
        End Using
    End Function
    ''' <summary>
    ''' Handles GET for API paths. Each branch sets the status and buffer, and the block at the end
    ''' sends them. It declares no return value and returns none.
    ''' </summary>
    Public Function ProcessApiGet(ByVal req As WebSocketSharp.Net.HttpListenerRequest, ByVal res As WebSocketSharp.Net.HttpListenerResponse)
        Dim buffer As Byte() = Nothing

        ' This removes every "/api" in the path, not just a leading one.
        Dim url = req.Url.AbsolutePath.Replace("/api", "")
        ' String.Equals is ordinal and ignores Option Compare Text; the id of "/encoders" and
        ' "/packagers" comes from the query string. The description needs no token.
        If url.Equals("/openapi.json") Then
            res.ContentType = "application/json"
            res.StatusCode = HttpStatusCode.OK
            buffer = System.Text.Encoding.UTF8.GetBytes(BuildOpenApiSpec())
        ElseIf Not CheckApiToken(req, False) Then
            res.StatusCode = HttpStatusCode.Unauthorized
            buffer = System.Text.Encoding.UTF8.GetBytes("Bearer token missing, expired or lacks Read")
        ElseIf url.Equals("/encoders") Then
            ' ParseQueryString accepts the leading "?" that Url.Query includes.
            Dim data As String = req.Url.Query
            Dim requestParams As NameValueCollection = Nothing
            If data IsNot Nothing Then
                requestParams = HttpUtility.ParseQueryString(data)
            End If
            Dim encodersJson = Nothing
            ' Under Option Compare Text, a missing id compares equal to "", so a query without an
            ' id returns every encoder.
            If data IsNot Nothing AndAlso requestParams("id") <> "" Then
                'Return only the requested encoder (its EncoderUnitGuid or playerid)
                Dim encoder As EncoderUnit = service.EncoderUnits.Find(Function(x) x.EncoderUnitGuid.ToString() = requestParams("id") OrElse x.playerid.ToString() = requestParams("id"))

                ' The Error handler marks each serialization error handled, so a member that fails
                ' to serialize is skipped instead of aborting the whole response.
                encodersJson = JsonConvert.SerializeObject(encoder, Newtonsoft.Json.Formatting.Indented, New JsonSerializerSettings() With {
                                                       .ContractResolver = New IgnoreGuidsResolver(),
                    .Error = Function(serializer As Object, err As Serialization.ErrorEventArgs)
                                 err.ErrorContext.Handled = True
                                 Return Nothing
                             End Function
                })
            Else
                'Return whole object
                encodersJson = JsonConvert.SerializeObject(service.EncoderUnits, Newtonsoft.Json.Formatting.Indented, New JsonSerializerSettings() With {
                                                       .ContractResolver = New IgnoreGuidsResolver(),
                    .Error = Function(serializer As Object, err As Serialization.ErrorEventArgs)
                                 err.ErrorContext.Handled = True
                                 Return Nothing
                             End Function
                })
            End If

            res.StatusCode = HttpStatusCode.OK
            buffer = System.Text.Encoding.UTF8.GetBytes(encodersJson)
        ElseIf url.Equals("/packagers") Then
            Dim packagerList As New List(Of IPackager)
            Dim data As String = req.Url.Query
            Dim requestParams As NameValueCollection = Nothing
            If data IsNot Nothing Then
                requestParams = HttpUtility.ParseQueryString(data)
            End If
            Dim Packagers As String


            ' Same id rule as /encoders. An id that matches no packager still adds Nothing to the
            ' list, so the body becomes [null] with status 200.
            If data IsNot Nothing AndAlso requestParams("id") <> "" Then
                'Return only the requested packager
                Dim packager As IPackager = service.luaEngine.GetPackagers().Find(Function(x) x.Id.ToString() = requestParams("id"))
                packagerList.Add(packager)

            Else
                'Return whole object
                service.luaEngine.GetPackagers.ForEach(Sub(p) packagerList.Add(p))

            End If
            Packagers = JsonConvert.SerializeObject(packagerList, Newtonsoft.Json.Formatting.Indented, New JsonSerializerSettings() With {
                                                           .ContractResolver = New IgnoreGuidsResolver(),
                        .Error = Function(serializer As Object, err As Serialization.ErrorEventArgs)
                                     err.ErrorContext.Handled = True
                                     Return Nothing
                                 End Function
                    })
            res.StatusCode = HttpStatusCode.OK
            buffer = System.Text.Encoding.UTF8.GetBytes(Packagers)
        ElseIf url.StartsWith("/splices") Then
            ' With no id, every packager is reported; with an id, only the packagers whose Id text
            ' matches.
            Dim packagerId = req.QueryString("id")
            ' history sets how many recent markers to return: a missing value or non-numeric text
            ' keeps 50, and a negative number becomes 0, which returns no markers.
            Dim historyCount As Integer = 50
            If Not String.IsNullOrEmpty(req.QueryString("history")) Then
                ' A history that is not a number keeps the default 50.
                If Not Integer.TryParse(req.QueryString("history"), historyCount) Then historyCount = 50
            End If
            If historyCount < 0 Then
                historyCount = 0
            End If

            Dim packagers As New JArray()

            For Each packager In service.luaEngine.GetPackagers()
                ' Under Option Compare Text this <> ignores case, so an id in different letter
                ' case still matches.
                If Not String.IsNullOrEmpty(packagerId) Then
                    If packager.Id.ToString() <> packagerId Then
                        Continue For
                    End If
                End If

                Dim hlsPackager = TryCast(packager, HLS.HLSPackager) 'It might later not be an HLS packager...

                Dim packagerJson As New JObject(
                New JProperty("id", packager.Id),
                New JProperty("name", packager.Name),
                New JProperty("enabled", packager.Enabled)
                )

                ' Packagers that are not HLS get only id, name, enabled and scte35Supported False,
                ' with no pending or markers keys.
                If hlsPackager Is Nothing Then
                    packagerJson.Add(New JProperty("scte35Supported", False))

                    packagers.Add(packagerJson)
                    Continue For
                End If
                packagerJson.Add(New JProperty("scte35Supported", True))
                packagerJson.Add(New JProperty("segmentDurationSec", hlsPackager.MediaSegmentDuration.TotalSeconds))
                packagerJson.Add(New JProperty("spliceUpdateToleranceSec", hlsPackager.SpliceUpdateToleranceSec))
                packagerJson.Add(New JProperty("spliceFiredMemorySec", hlsPackager.SpliceFiredMemorySec))
                packagerJson.Add(New JProperty("breakOnAir", hlsPackager.MarkSegments))

                Dim pendingArray As New JArray()

                ' Times use the round-trip "o" format, and unset nullable times become JSON null.
                ' secondsUntil is rounded to 3 decimals, for example 12.34567 becomes 12.346.
                For Each splice In hlsPackager.GetScheduledSplices()
                    pendingArray.Add(New JObject(
                                    New JProperty("eventId", splice.EventId),
                                    New JProperty("startUtc", splice.StartUtc.ToString("o")),
                                    New JProperty("durationSec", splice.DurationSec),
                                    New JProperty("secondsUntil", Math.Round(splice.SecondsUntil, 3)),
                                    New JProperty("announceUtc", If(splice.AnnounceUtc.HasValue, splice.AnnounceUtc.Value.ToString("o"), Nothing)),
                                    New JProperty("announced", splice.Announced),
                                    New JProperty("announcedUtc", If(splice.AnnouncedUtc.HasValue, splice.AnnouncedUtc.Value.ToString("o"), Nothing)),
                                    New JProperty("revision", splice.Revision),
                                    New JProperty("availNum", splice.AvailNum),
                                    New JProperty("uniqueProgramId", splice.UniqueProgramId),
                                    New JProperty("createdUtc", splice.CreatedUtc.ToString("o")),
                                    New JProperty("updatedUtc", splice.UpdatedUtc.ToString("o"))
                    ))
                Next

                packagerJson.Add(New JProperty("pending", pendingArray))

                Dim markersArray As New JArray()

                If historyCount > 0 Then
                    Dim markerHistory = hlsPackager.MarkerHistory
                    ' Takes the last historyCount entries. With 120 markers and history 50,
                    ' startIndex is 70 and entries 70 to 119 are sent; with 30 markers, entries 0
                    ' to 29 are sent.
                    Dim startIndex = Math.Max(0, markerHistory.Count - historyCount)

                    For markerIndex = startIndex To markerHistory.Count - 1
                        Dim marker = markerHistory(markerIndex)
                        ' Nothing entries are skipped, so the array can hold fewer markers than
                        ' requested.
                        If marker Is Nothing Then
                            Continue For
                        End If

                        markersArray.Add(New JObject(
                                        New JProperty("utc", marker.Utc.ToUniversalTime().ToString("o")),
                                        New JProperty("type", marker.Type),
                                        New JProperty("eventId", marker.EventId),
                                        New JProperty("durationSec", marker.DurationSec),
                                        New JProperty("spliceUtc", If(marker.SpliceUtc.HasValue, marker.SpliceUtc.Value.ToUniversalTime().ToString("o"), Nothing)),
                                        New JProperty("revision", marker.Revision),
                                        New JProperty("scte35Base64", marker.Scte35Base64)
                        ))
                    Next
                End If

                packagerJson.Add(New JProperty("markers", markersArray))

                packagers.Add(packagerJson)
            Next

            ' 404 is returned only when an id was given and nothing matched. With no id and no
            ' packagers, the reply is 200 with an empty packagers array.
            If (Not String.IsNullOrEmpty(packagerId)) AndAlso packagers.Count = 0 Then
                res.StatusCode = HttpStatusCode.NotFound
                buffer = System.Text.Encoding.UTF8.GetBytes("Packager Not Found")
            Else
                Dim responseJson As New JObject(
                New JProperty("utc", DateTime.UtcNow.ToString("o")),
                New JProperty("packagers", packagers)
                )

                res.ContentType = "application/json"
                res.StatusCode = HttpStatusCode.OK
                buffer = System.Text.Encoding.UTF8.GetBytes(responseJson.ToString(Newtonsoft.Json.Formatting.Indented))
            End If
        End If
        ' buffer stays Nothing only for an authorised path that matches no route, which sends an
        ' empty body with the response's default status. Close(buffer, True) writes the bytes
        ' synchronously before closing.
        If buffer IsNot Nothing Then
            res.ContentLength64 = buffer.Length
            res.Close(buffer, True)
        Else
            res.ContentLength64 = 0
            res.Close()
        End If

    End Function

End Class
