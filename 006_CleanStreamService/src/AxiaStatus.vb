Option Compare Text

''' <summary>
''' Maps the five pins of one status (GPI) port to the unit states they show. Every pin starts as
''' none. Status names match AxiaControl.ControlType by name, plus playbackstopped.
''' </summary>
Public Class AxiaStatus
    Public _port As Integer = 0
    Public _pin1 As Status = Status.none
    Public _pin2 As Status = Status.none
    Public _pin3 As Status = Status.none
    Public _pin4 As Status = Status.none
    Public _pin5 As Status = Status.none
    Public guid As Guid = Nothing
    Public id As String = Guid.NewGuid.ToString

    Public Property Port As Integer
        Get
            Return _port
        End Get
        Set(value As Integer)
            _port = value
        End Set
    End Property

    Public Property Pin1 As Status
        Get
            Return _pin1
        End Get
        Set(value As Status)
            _pin1 = value
        End Set
    End Property

    Public Property Pin2 As Status
        Get
            Return _pin2
        End Get
        Set(value As Status)
            _pin2 = value
        End Set
    End Property

    Public Property Pin3 As Status
        Get
            Return _pin3
        End Get
        Set(value As Status)
            _pin3 = value
        End Set
    End Property

    Public Property Pin4 As Status
        Get
            Return _pin4
        End Get
        Set(value As Status)
            _pin4 = value
        End Set
    End Property

    Public Property Pin5 As Status
        Get
            Return _pin5
        End Get
        Set(value As Status)
            _pin5 = value
        End Set
    End Property

    Public Sub New(port As Integer)
        _port = port
        guid = Guid.NewGuid()
    End Sub

    ''' <summary>
    ''' The same names and numbers as AxiaControl.ControlType (none = 0 to reload = 21), then
    ''' playbackstopped = 22.
    ''' </summary>
    Public Enum Status
        none = 0
        pulse1
        pulse2
        pulse3
        pulse4
        pulse5
        pulse6
        pulse7
        pulse8
        pulse9
        pulse10
        static1
        static2
        static3
        static4
        static5
        static6
        static7
        static8
        static9
        static10
        reload
        playbackstopped
    End Enum
End Class

''' <summary>
''' A Wheatstone status port: the port on one blade (Server) and the single state it shows.
''' </summary>
Public Class WSStatus
    Inherits AxiaStatus

    Public _server As String = ""
    Public type As Status = Status.none
    Public Property StatusObj As Status
        Get
            Return type
        End Get
        Set(value As Status)
            type = value
        End Set
    End Property
    Public Property Server As String
        Get
            Return _server
        End Get
        Set(value As String)
            _server = value
        End Set
    End Property

    Public Sub New(port As Integer)
        MyBase.New(port)
    End Sub
End Class

''' <summary>
''' Ends a pulse: when it elapses, the pin of the GPI port goes back (H).
''' </summary>
Public Class GPIOTimer
    Inherits Timers.Timer
    Public port As Integer
    Public pin As Integer
    Public Sub New(port As Integer, pin As Integer)
        Me.port = port
        Me.pin = pin
        AutoReset = False
    End Sub
End Class

''' <summary>
''' Carries a static GPIO state change: the control and the level character (76 L or 72 H).
''' </summary>
Public Class StaticGPIOTimer
    Inherits Timers.Timer
    Public control As AxiaControl.ControlType
    Public level As Integer
    Public Sub New(control As AxiaControl.ControlType, level As Integer)
        Me.control = control
        Me.level = level
        AutoReset = False
    End Sub
End Class

''' <summary>
''' Carries a GPIO pulse for a control.
''' </summary>
Public Class PulseGPIOTimer
    Inherits Timers.Timer
    Public control As AxiaControl.ControlType
    Public Sub New(control As AxiaControl.ControlType)
        Me.control = control
        AutoReset = False
    End Sub
End Class

''' <summary>
''' Carries a static Wheatstone state change: the control and its level (True = 1).
''' </summary>
Public Class StaticWSTimer
    Inherits Timers.Timer
    Public control As WSControl
    Public level As Boolean
    Public Sub New(control As WSControl, level As Boolean)
        Me.control = control
        Me.level = level
        AutoReset = False
    End Sub
End Class

''' <summary>
''' Carries a Wheatstone pulse for a control.
''' </summary>
Public Class PulseWSTimer
    Inherits Timers.Timer
    Public control As WSControl
    Public Sub New(control As WSControl)
        Me.control = control
        AutoReset = False
    End Sub
End Class

''' <summary>
''' Ends a Wheatstone pulse on a status port when it elapses.
''' </summary>
Public Class WSGPIOTimer
    Inherits Timers.Timer
    Public statusPort As WSStatus
    Public Sub New(statusPort As WSStatus)
        Me.statusPort = statusPort
        AutoReset = False
    End Sub
End Class

''' <summary>
''' Sets the property named prop of target to val when it elapses (once).
''' </summary>
Public Class DelayedCommandTimer
    Inherits Timers.Timer
    Public target As Object
    Public prop As String
    Public val As Object
    Public Sub New(target As Object, prop As Object, val As Object)
        Me.target = target
        Me.prop = CStr(prop)
        Me.val = val
        AutoReset = False
    End Sub
End Class
