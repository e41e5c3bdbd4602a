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
End Module
