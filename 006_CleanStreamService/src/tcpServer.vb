Imports System.Net
Imports System.Net.Sockets
Imports System.IO
Imports System.ServiceProcess
Imports CleanStreamPrototypes.CleanStreamPrototypes

''' <summary>
''' Owns one listening port. The constructor gives each instance its own log file and registers it
''' in all_servers. Listen blocks while accepting clients and hands each one to tcpControl.
''' </summary>
Public Class tcpServer
    Public port As Integer
    Dim listener As TcpListener
    Public stop_server As Boolean = False
    Event RaiseFailure(ByVal port As Integer)
    Event WebsocketSend(ByVal str As String)
    Event RestartService()
    Public DelayUnits As List(Of EncoderUnit)
    Public EPLicence As Licence
    Public datalogger As log4net.ILog
    Public log As log4net.ILog
    Public Shared all_servers As New List(Of tcpServer)
    Public id As String = Guid.NewGuid.ToString
    Public listenbool As Boolean = False
    Dim engine As LuaEngine.Engine

    Public Sub New(ByVal port As Integer, units As List(Of EncoderUnit), engine As LuaEngine.Engine)
        Me.engine = engine
        Me.port = port
        DelayUnits = units

        ' The logger name includes the instance id, so servers on different ports, or restarted
        ' ones, never share a logger. The file name carries the port and the construction time.
        log = log4net.LogManager.GetLogger("TCPControlAppender" + Me.id)
        log4net.Config.BasicConfigurator.Configure()
        Logger4net.SetLevel("TCPControlAppender" + Me.id, "INFO")
        Dim appender = Logger4net.CreateFileAppender("TCPControlAppender_" + Me.id, AppDomain.CurrentDomain.BaseDirectory + "\logs\tcpcontrol\tcpcontrolserver_" + port.ToString + "_" + Date.Now.ToString("yyyy-MM-dd_HH-mm-ss") + ".log")
        CleanStreamService.Logger4net.AddAppender2(Me.log, appender)

        ' IPAddress.Any accepts connections on every local interface.
        listener = New TcpListener(IPAddress.Any, port)
        all_servers.Add(Me)
    End Sub

    ''' <summary>
    ''' This counts all tcpServer instances in the shared list, not the connections of this server.
    ''' </summary>
    ReadOnly Property ListenerCount As Integer
        Get
            Return all_servers.Count
        End Get
    End Property

    ''' <summary>
    ''' After the port changes, ClearPort stops the old listener and starts listening on the new
    ''' port, so this call blocks inside Listen on the calling thread.
    ''' </summary>
    Public Sub ChangePort(port As Integer)
        Me.port = port
        ClearPort()
    End Sub

    ''' <summary>
    ''' Listen blocks the calling thread. If Start fails, it raises RaiseFailure, removes this
    ''' server from all_servers and returns without raising RestartService. listenbool is checked
    ''' only between accepts, so stopping the listener is what breaks a pending AcceptTcpClient;
    ''' that exception is logged as a port failure.
    ''' </summary>
    Public Sub Listen()
        Try
            listenbool = True
            listener.Start()
        Catch exc As Exception
            log.Error("[TCP CONTROL] Listener Start Port Failure - " + exc.ToString)
            RaiseEvent RaiseFailure(port)
            all_servers.Remove(Me)
            Return
        End Try
        Try
            While listenbool
                ' EPLicence is read at accept time, so a changed licence applies only to
                ' connections accepted afterwards.
                Dim control_router As tcpControl = New tcpControl(listener.AcceptTcpClient, DelayUnits, port, log, engine) With {.EPLicence = EPLicence}
                AddHandler control_router.WebsocketSend, Sub(str As String) RaiseEvent WebsocketSend(str)
                control_router.Start()
            End While
        Catch exc As Exception
            log.Error("[TCP CONTROL] Port Failure - " + exc.ToString)
            RaiseEvent RaiseFailure(port)
        End Try
        ' This is reached whenever the accept loop ends, whether through an exception or through
        ' listenbool turning False.
        RaiseEvent RestartService()
    End Sub

    ''' <summary>
    ''' Stopping the listener makes the blocked AcceptTcpClient in the running Listen throw, so that
    ''' thread raises RaiseFailure and then RestartService. This thread then listens again on port
    ''' through RestartServer and stays inside it.
    ''' </summary>
    Public Sub ClearPort()
        Try
            listenbool = False
            listener.Stop()
            listener = Nothing
            RestartServer()
        Catch exc As Exception
            log.Error("[TCP CONTROL] Close Port Failure - " + exc.ToString)
        End Try
    End Sub

    Public Sub RestartServer()
        Try
            listener = New TcpListener(IPAddress.Any, port)
            Listen()
        Catch exc As Exception
            log.Error("[TCP CONTROL] Restart Port Failure - " + exc.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Because listener is set to Nothing, a later ClearPort fails on listener.Stop, and that
    ''' failure is only logged.
    ''' </summary>
    Public Sub StopListening()
        If Not listener Is Nothing Then
            listener.Stop()
            listener.Stop()
            listener.Server.Close()
            listener = Nothing
        End If
        all_servers.Remove(Me)
    End Sub

End Class

Public Class Logger4net

    Public Sub AddAppender(ByVal loggerName As String, ByVal appender As log4net.Appender.IAppender)

        Dim l As log4net.ILog = log4net.LogManager.GetLogger(loggerName)
        Dim log As log4net.Repository.Hierarchy.Logger = l.Logger

        log.AddAppender(appender)

    End Sub

    ''' <summary>
    ''' The cast succeeds only for loggers from log4net's hierarchy repository, which
    ''' LogManager.GetLogger returns by default.
    ''' </summary>
    Public Shared Sub AddAppender2(ByVal log As log4net.ILog, ByVal appender As log4net.Appender.IAppender)

        CType(log.Logger, log4net.Repository.Hierarchy.Logger).AddAppender(appender)
    End Sub

    Public Shared Sub RemoveAppender2(ByVal log As log4net.ILog, ByVal appender As log4net.Appender.IAppender)

        CType(log.Logger, log4net.Repository.Hierarchy.Logger).RemoveAppender(appender)
    End Sub

    ''' <summary>
    ''' The level is looked up by name in the hierarchy's LevelMap, for example "INFO".
    ''' </summary>
    Public Shared Sub SetLevel(ByVal loggerName As String, ByVal levelName As String)

        Dim l As log4net.ILog = log4net.LogManager.GetLogger(loggerName)
        Dim log As log4net.Repository.Hierarchy.Logger = l.Logger
        log.Level = log.Hierarchy.LevelMap(levelName)

    End Sub

    ''' <summary>
    ''' The file rolls by size at 30000KB and keeps up to 10 backups. PreserveLogFileNameExtension
    ''' keeps ".log" at the end of rolled names. MinimalLock opens the file only while writing.
    ''' DatePattern matters only for date-based rolling, not here. The layout is activated and
    ''' attached before the appender's ActivateOptions, which needs it.
    ''' </summary>
    Public Shared Function CreateFileAppender(ByVal name As String, ByVal fileName As String) As log4net.Appender.IAppender
        Dim appender As New log4net.Appender.RollingFileAppender()
        appender.Name = name
        appender.File = fileName
        appender.AppendToFile = True
        appender.RollingStyle = log4net.Appender.RollingFileAppender.RollingMode.Size
        appender.MaximumFileSize = "30000KB"
        appender.MaxSizeRollBackups = 10
        appender.DatePattern = "-yyyyMMdd"
        appender.StaticLogFileName = False
        appender.PreserveLogFileNameExtension = True

        Dim layout As New log4net.Layout.PatternLayout()

        layout.ConversionPattern = "%date [%-5level] - %message%newline"
        appender.LockingModel = New log4net.Appender.FileAppender.MinimalLock()
        layout.ActivateOptions()
        appender.Layout = layout
        appender.ActivateOptions()

        Return appender
    End Function

    ''' <summary>
    ''' Accepts a literal IP or a host name; a host name is resolved to its first address. Returns
    ''' Nothing if there is no address or if anything throws, such as a DNS failure or a non-numeric
    ''' port for CInt. LocalPort 0 lets the system pick the sending port.
    ''' </summary>
    Public Shared Function CreateUDPAppender(ByVal name As String, ByVal remoteaddress As String, ByVal remoteport As String) As log4net.Appender.IAppender

        Try

            Dim remote As System.Net.IPAddress = Nothing
            System.Net.IPAddress.TryParse(remoteaddress, remote)

            If remote Is Nothing Then
                Dim Host As IPHostEntry = Dns.GetHostEntry(remoteaddress)
                If Host.AddressList.Count > 0 Then
                    remoteaddress = Host.AddressList(0).ToString
                Else
                    Return Nothing
                End If

            End If

            Dim appender As New log4net.Appender.UdpAppender()
            appender.Name = name
            appender.RemoteAddress = System.Net.IPAddress.Parse(remoteaddress)
            appender.RemotePort = CInt(remoteport)
            appender.LocalPort = 0

            Dim layout As New log4net.Layout.PatternLayout()

            layout.ConversionPattern = "%date [%-5level] - %message%newline"
            layout.ActivateOptions()
            appender.Layout = layout
            appender.ActivateOptions()

            Return appender

        Catch ex As Exception
            Return Nothing
        End Try


    End Function

End Class
