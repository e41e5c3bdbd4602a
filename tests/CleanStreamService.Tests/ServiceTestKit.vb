Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Xml

<Assembly: Xunit.CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The service as mono-service runs it: OnStart and OnStop are reached through a subclass.
''' </summary>
Public Class TestService
    Inherits CleanStreamService.CleanStream

    Shared Sub New()
        ' Many services start and stop in one test process; Mono adds pool threads slowly.
        Threading.ThreadPool.SetMinThreads(100, 100)
    End Sub

    Public Sub StartService()
        OnStart(New String() {})
    End Sub

    Public Sub StopService()
        OnStop()
    End Sub
End Class

Public Module ServiceTestKit
    Private shippedSettings As String

    Public ReadOnly Property BaseDir As String
        Get
            Return AppDomain.CurrentDomain.BaseDirectory
        End Get
    End Property

    Public ReadOnly Property SettingsPath As String
        Get
            Return Path.Combine(BaseDir, "Settings.xml")
        End Get
    End Property

    Public Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        Return port
    End Function

    ''' <summary>
    ''' The shipped Settings.xml with free ports for the three servers; change lets a test set
    ''' more. Returns the document written.
    ''' </summary>
    ''' <summary>A TCP control LOGIN with the global password that SetPassword puts in the settings.</summary>
    Public Const TcpLogin As String = "LOGIN admin tcp-pass"

    Public Sub SetPassword(doc As XmlDocument)
        doc.SelectSingleNode("/configuration/globalSettings/password").InnerText = "tcp-pass"
    End Sub

    Public Function WriteSettings(Optional change As Action(Of XmlDocument) = Nothing) As XmlDocument
        If shippedSettings Is Nothing Then shippedSettings = File.ReadAllText(Path.Combine(BaseDir, "Settings.shipped.xml"))
        Dim doc As New XmlDocument()
        doc.LoadXml(shippedSettings)
        doc.SelectSingleNode("/configuration/globalSettings/webPort").InnerText = FreePort().ToString
        doc.SelectSingleNode("/configuration/globalSettings/HLSwebPort").InnerText = FreePort().ToString
        doc.SelectSingleNode("/configuration/globalSettings/tcpControl").InnerText = FreePort().ToString
        doc.SelectSingleNode("/configuration/globalSettings/luaEngineStartUpDelay").InnerText = "0"
        If change IsNot Nothing Then change(doc)
        doc.Save(SettingsPath)
        Return doc
    End Function

    ''' <summary>
    ''' Tests begin behind the licence check: the EncoderUnit nodes of settingsXml (the inside of a
    ''' Cleanstream section) load through LoadPlayerSettings, as ReloadPlayer loads a unit.
    ''' </summary>
    Public Function LoadUnits(svc As CleanStreamService.CleanStream, settingsXml As String) As List(Of CleanStreamService.EncoderUnit)
        Dim doc As New XmlDocument()
        doc.LoadXml("<configuration><Cleanstream>" & settingsXml & "</Cleanstream></configuration>")
        svc.LoadPlayerSettings(doc.SelectNodes("configuration/Cleanstream/EncoderUnit"), doc, 0)
        Return svc.EncoderUnits
    End Function

    Public Function Setting(doc As XmlDocument, name As String) As String
        Return doc.SelectSingleNode("/configuration/globalSettings/" & name).InnerText
    End Function

    Public Function Listens(port As Integer) As Boolean
        Using client As New TcpClient()
            Try
                Dim connect = client.ConnectAsync(IPAddress.Loopback, port)
                Return connect.Wait(2000) AndAlso client.Connected
            Catch ex As Exception
                Return False
            End Try
        End Using
    End Function

    Public Function WaitFor(condition As Func(Of Boolean), Optional timeoutMs As Integer = 10000) As Boolean
        Dim sw = Stopwatch.StartNew()
        While sw.ElapsedMilliseconds < timeoutMs
            If condition() Then Return True
            Threading.Thread.Sleep(100)
        End While
        Return condition()
    End Function

    ''' <summary>
    ''' One request to 127.0.0.1:port, redirects not followed and the connection not kept alive
    ''' (Mono would reuse a closed one); sessionId goes as the JSESSIONID cookie, token as the
    ''' bearer, a body as a form.
    ''' </summary>
    Public Function SendHttp(port As Integer, method As String, path As String, Optional body As String = Nothing,
                             Optional sessionId As String = Nothing, Optional token As String = Nothing) As HttpAnswer
        Dim req = CType(WebRequest.Create("http://127.0.0.1:" & port & path), HttpWebRequest)
        req.Method = method
        req.Timeout = 10000
        req.KeepAlive = False
        req.AllowAutoRedirect = False
        If sessionId IsNot Nothing Then req.Headers.Add("Cookie", "JSESSIONID=" & sessionId)
        If token IsNot Nothing Then req.Headers.Add("Authorization", "Bearer " & token)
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
                Return New HttpAnswer With {.Status = CInt(res.StatusCode), .Body = reader.ReadToEnd(), .Headers = res.Headers}
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The session id of a new administrator (a csuser and its RPCookie in the service's database).
    ''' </summary>
    Public Function AdminSession(svc As CleanStreamService.CleanStream) As String
        Dim sid As String = Guid.NewGuid.ToString("N")
        svc.db.GetCollection(Of CleanStreamService.csuser)("users").Insert(New CleanStreamService.csuser With {.Username = "admin-" & sid, .isAdmin = True})
        svc.db.GetCollection(Of CleanStreamService.RPCookie)("cookies").Insert(New CleanStreamService.RPCookie With {.Username = "admin-" & sid, .SessionID = sid})
        Return sid
    End Function
End Module

''' <summary>The answer SendHttp gives; ToString is "status body".</summary>
Public Class HttpAnswer
    Public Status As Integer
    Public Body As String
    Public Headers As WebHeaderCollection

    Public Overrides Function ToString() As String
        Return Status & " " & Body
    End Function
End Class
