Imports LuaEngine


''' <summary>
''' Wraps an Http server so the Lua engine can use it as a data channel. The constructor builds the
''' server, forwards its settings and player events, and turns its Lua callbacks into DataReceived
''' events.
''' </summary>
Public Class HTTPLuaEngine
    Implements IDataChannelReceive

    ''' <summary>
    ''' Created once in the constructor. Every other member delegates to this one instance.
    ''' </summary>
    Private httphandler As Http

    Public Event SaveSettings()
    Public Event AddNewPlayer()
    Public Event DeletePlayer(guid As String)

    ''' <summary>
    ''' logger is assigned first so it is set before the Http instance or any handler exists. db,
    ''' licence and theme are applied through an object initializer right after construction.
    ''' </summary>
    Public Sub New(EncoderUnit As List(Of EncoderUnit), logger As log4net.ILog, port As Integer, ByRef lamelist As List(Of PlayerLameClass), ByRef email As EmailSettings, ByRef service As CleanStream, ByRef axiagpio As AxiaGPIO, useSSL As Boolean, db As LiteDB.LiteDatabase, EPLicence As Licence, cssTheme As Http.bootstrapTheme, Optional cert As System.Security.Cryptography.X509Certificates.X509Certificate2 = Nothing)
        Me.logger = logger
        httphandler = New Http(EncoderUnit, logger, port, lamelist, email, service, axiagpio, useSSL, cert) With {.db = db, .EPLicence = EPLicence, .cssTheme = cssTheme}
        ' These lambdas re-raise the server's events from this class, so subscribers never need to
        ' reach httphandler directly.
        AddHandler httphandler.SaveSettings, Sub() RaiseEvent SaveSettings()
        AddHandler httphandler.AddNewPlayer, Sub() RaiseEvent AddNewPlayer()
        AddHandler httphandler.DeletePlayer, Sub(guid As String) RaiseEvent DeletePlayer(guid)

        ' Every Lua callback from the server is re-published as DataReceived through
        ' ProcessLuaCallBack.
        AddHandler httphandler.LuaCallBack, AddressOf ProcessLuaCallBack

    End Sub

    Public Function GetJSONObjectParseErrors(obj As Object) As String
        Return Http.GetJSONObjectParseErrors(obj)
    End Function

    Public Sub BroadcastMessage(message As String)
        httphandler.BroadcastMessage(message)
    End Sub

    Public Sub BroadcastAxiaMessage(message As String)
        httphandler.BroadcastAxiaMessage(message)
    End Sub

    Public Sub BroadcastDebugMessage(message As String)
        httphandler.BroadcastDebugMessage(message)
    End Sub

    ''' <summary>
    ''' body is typed Object, so body.Path is resolved late at run time and only when logging is on.
    ''' data is decoded as UTF-8 only for the log line; the raw bytes go into the event args
    ''' unchanged.
    ''' </summary>
    Public Sub ProcessLuaCallBack(ByVal body As Object, ByVal ip As String, ByVal length As Integer, ByVal port As Integer, ByVal data As Byte())
        If Me.LoggingEnabled = True Then logger.Info("HTTP RX " & body.Path & " - " & System.Text.Encoding.UTF8.GetString(data))
        RaiseEvent DataReceived(Me, New LuaEngine.DataReceivedEventArgs With {.IP = ip, .Object = body, .Port = port, .Length = length, .Data = data})
    End Sub

    Public Property Name As String = "Http" Implements IDataChannel.Name

    Public ReadOnly Property IsConnected As Boolean Implements IDataChannel.IsConnected
        Get
            ' Reports True unconditionally, even after Disconnect has stopped the server.
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Does nothing; nothing is started here.
    ''' </summary>
    Public Sub Connect() Implements IDataChannel.Connect

    End Sub


    ''' <summary>
    ''' WebSocket clients are disconnected before the server itself is stopped.
    ''' </summary>
    Public Sub Disconnect() Implements IDataChannel.Disconnect
        httphandler.DisconnectWebSockets()
        httphandler.Stop()

    End Sub

    ''' <summary>
    ''' The setter discards the value, so the port reported is always the one given to the
    ''' constructor.
    ''' </summary>
    Public Property Port As Integer Implements IDataChannel.Port
        Get
            Return httphandler.port
        End Get
        Set(value As Integer)
        End Set
    End Property

    Public ReadOnly Property Type As String Implements IDataChannel.Type
        Get
            Return "httpServer"
        End Get
    End Property

    ''' <summary>
    ''' Stays -1 until the owner assigns an Id.
    ''' </summary>
    Public Property Id As Integer = -1 Implements IDataChannel.Id

    ''' <summary>
    ''' Passes straight through to httphandler, so a change applies to the running server object.
    ''' </summary>
    Public Property cssTheme As Http.bootstrapTheme
        Get
            Return httphandler.cssTheme
        End Get
        Set(value As Http.bootstrapTheme)
            httphandler.cssTheme = value
        End Set
    End Property
    Public Property LoggingEnabled As Boolean = False Implements IDataChannel.LoggingEnabled


    ''' <summary>
    ''' Kept out of Newtonsoft serialization of the channel.
    ''' </summary>
    <Newtonsoft.Json.JsonIgnore()>
    Public logger As log4net.ILog
    Public Event DataReceived As EventHandler(Of LuaEngine.DataReceivedEventArgs) Implements IDataChannelReceive.DataReceived

End Class
