Imports System.IO
Imports System.Net
Imports System.Threading
Imports log4net

''' <summary>
''' The HTTP server on HLSWebPort that serves what the units' HLS folder outputs write: playlists
''' and segments. A path is looked up under documentRoot first, then in the folder of every enabled
''' HLSFileOutput of the units (as /file or /packager name/file). GET and HEAD only.
''' </summary>
Public Class HttpHLS
    ''' <summary>
    ''' The TCP port the listener binds to on every host name.
    ''' </summary>
    Private ReadOnly _port As Integer
    ''' <summary>
    ''' The absolute document root, searched before any unit's HLS output folders.
    ''' </summary>
    Private ReadOnly _root As String
    Private ReadOnly _logger As ILog
    ''' <summary>
    ''' The shared unit list. It may be Nothing, in which case only the document root is served.
    ''' </summary>
    Private ReadOnly _units As List(Of EncoderUnit)
    Private _listener As HttpListener
    ''' <summary>
    ''' Loop flag for Start. Stop clears it, so the GetContext failure caused by closing the
    ''' listener ends the loop without being logged.
    ''' </summary>
    Private _running As Boolean

    Public Sub New(port As Integer, documentRoot As String, logger As ILog, Optional units As List(Of EncoderUnit) = Nothing)
        _port = port
        ' An empty or null root falls back to the application's base directory. GetFullPath makes
        ' the later prefix checks compare absolute paths.
        _root = Path.GetFullPath(If(String.IsNullOrEmpty(documentRoot), AppDomain.CurrentDomain.BaseDirectory, documentRoot))
        ' Falls back to a logger for this class when none is given.
        _logger = If(logger, LogManager.GetLogger(GetType(HttpHLS)))
        _units = units
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return _port
        End Get
    End Property

    ''' <summary>Listens until Stop is called; run it on its own thread.</summary>
    Public Sub Start()
        Try
            ' Creates the root folder if it is missing, so the listener starts even before any
            ' file has been written.
            Directory.CreateDirectory(_root)
            _listener = New HttpListener()
            ' The "+" host binds the port for every host name the request may carry.
            _listener.Prefixes.Add("http://+:" & _port & "/")
            _listener.Start()
            _running = True
            _logger.Info("HLS web server listening on port " & _port & ", serving " & _root)
        Catch ex As Exception
            _logger.Error("HLS web server could not start on port " & _port & ": " & ex.Message)
            ' If startup fails, _running stays False and Start returns without serving anything.
            Return
        End Try
        While _running
            Dim context As HttpListenerContext
            Try
                ' GetContext blocks until a request arrives. Closing the listener in Stop makes it
                ' throw, which ends the loop.
                context = _listener.GetContext()
            Catch ex As Exception
                If _running Then _logger.Error("HLS web server: " & ex.Message)
                Exit While
            End Try
            ' Each request is handed to the thread pool, so a slow file read does not hold up the
            ' accept loop. Context is declared inside the loop, so each work item gets its own
            ' request.
            ThreadPool.QueueUserWorkItem(Sub() Serve(context))
        End While
    End Sub

    Public Sub [Stop]()
        ' Cleared before closing, so the resulting GetContext exception is treated as a normal
        ' shutdown.
        _running = False
        Try
            If _listener IsNot Nothing Then _listener.Close()
        Catch ex As Exception
            _logger.Debug("HLS web server stop: " & ex.Message)
        End Try
        _listener = Nothing
    End Sub

    Private Sub Serve(context As HttpListenerContext)
        Dim response = context.Response
        Try
            ' Allows any origin, so players served from another site can fetch playlists and
            ' segments.
            response.AddHeader("Access-Control-Allow-Origin", "*")
            Dim method = context.Request.HttpMethod
            If method <> "GET" AndAlso method <> "HEAD" Then
                response.StatusCode = HttpStatusCode.MethodNotAllowed
                Return
            End If
            Dim file = FindFile(Uri.UnescapeDataString(context.Request.Url.AbsolutePath))
            If file Is Nothing Then
                response.StatusCode = HttpStatusCode.NotFound
                Return
            End If
            ' The whole file is read into memory before anything is written, so the Content-Length
            ' header matches the bytes sent.
            Dim data = IO.File.ReadAllBytes(file)
            response.ContentType = GetContentType(file)
            ' Playlists are marked no-cache so clients fetch them again instead of reusing an
            ' older list of segments.
            If file.EndsWith(".m3u8", StringComparison.OrdinalIgnoreCase) Then response.AddHeader("Cache-Control", "no-cache")
            response.ContentLength64 = data.Length
            ' HEAD gets the same headers and length but no body.
            If method = "GET" Then response.OutputStream.Write(data, 0, data.Length)
        Catch ex As Exception
            _logger.Debug("HLS web server request " & context.Request.Url.AbsolutePath & ": " & ex.Message)
            Try
                ' Setting the status can itself throw once headers are already sent, so that error
                ' is ignored.
                response.StatusCode = HttpStatusCode.InternalServerError
            Catch
            End Try
        Finally
            Try
                ' Runs on every path, including the early Returns, so each response is closed
                ' exactly once here.
                response.Close()
            Catch
            End Try
        End Try
    End Sub

    ''' <summary>The file a URL path names, or Nothing; a path never leaves the folder it is looked up in.</summary>
    Private Function FindFile(urlPath As String) As String
        ' A leading slash is removed and backslashes become forward slashes, so "/live/a.ts"
        ' becomes "live/a.ts".
        Dim relative = urlPath.TrimStart("/"c).Replace("\"c, "/"c)
        If relative = "" Then Return Nothing
        Dim found = Resolve(_root, relative)
        ' A match under the document root wins over any unit folder.
        If found IsNot Nothing OrElse _units Is Nothing Then Return found
        Dim units As List(Of EncoderUnit)
        SyncLock _units
            ' Copies the list under a lock, so other code that locks the same list can change it
            ' while the outputs are searched.
            units = _units.ToList()
        End SyncLock
        For Each unit In units
            Dim packager = unit?.HLSPackageManager
            If packager Is Nothing Then Continue For
            For Each output In packager.Outputs.OfType(Of HLS.HLSFileOutput)()
                If Not output.Enabled OrElse String.IsNullOrEmpty(output.OutputDirectory) Then Continue For
                found = Resolve(output.OutputDirectory, relative)
                ' The path may be prefixed with the packager's name. For packager "main",
                ' "main/index.m3u8" is retried as "index.m3u8" inside the output folder.
                If found Is Nothing AndAlso relative.StartsWith(packager.Name & "/", StringComparison.OrdinalIgnoreCase) Then
                    found = Resolve(output.OutputDirectory, relative.Substring(packager.Name.Length + 1))
                End If
                If found IsNot Nothing Then Return found
            Next
        Next
        Return Nothing
    End Function

    Private Shared Function Resolve(folder As String, relative As String) As String
        Try
            ' A trailing separator is forced onto the root, so a root of C:\hls does not accept
            ' C:\hls2\x.ts by a plain prefix match.
            Dim root = Path.GetFullPath(folder).TrimEnd(Path.DirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim full = Path.GetFullPath(Path.Combine(root, relative.Replace("/"c, Path.DirectorySeparatorChar)))
            ' GetFullPath resolves ".." first, so a path that climbs out of the folder fails the
            ' prefix check and is refused.
            If full.StartsWith(root, StringComparison.Ordinal) AndAlso IO.File.Exists(full) Then Return full
        Catch
        End Try
        ' Invalid path characters and other path errors end up here as "not found".
        Return Nothing
    End Function

    Private Shared Function GetContentType(file As String) As String
        Select Case Path.GetExtension(file).ToLowerInvariant()
            Case ".m3u8" : Return "application/vnd.apple.mpegurl"
            Case ".aac" : Return "audio/aac"
            Case ".mp3" : Return "audio/mpeg"
            Case ".ts" : Return "video/mp2t"
            ' Fragmented MP4 segments and MP4 audio files are all served as audio/mp4.
            Case ".m4s", ".mp4", ".m4a" : Return "audio/mp4"
            Case Else : Return "application/octet-stream"
        End Select
    End Function
End Class
