''' <summary>
''' Holds a port number, five pin slots that each take a ControlType, an enabled flag, a snake mode
''' and pin-group string, and two identifiers. WSControl extends it with a server string and a
''' single control type. Each property is a plain wrapper over a public field, so callers can use
''' either.
''' </summary>
Public Class AxiaControl
    Public _port As Integer = 0
    Public _pin1 As ControlType = ControlType.none
    Public _pin2 As ControlType = ControlType.none
    Public _pin3 As ControlType = ControlType.none
    Public _pin4 As ControlType = ControlType.none
    Public _pin5 As ControlType = ControlType.none
    Public snakeMode As String = ""
    Public enabled As Boolean = True
    Public pingroup As String = ""
    ''' <summary>
    ''' The initializer leaves this as the empty Guid, but the only constructor replaces it with a
    ''' fresh one.
    ''' </summary>
    Public guid As Guid = Nothing
    ''' <summary>
    ''' A separate random GUID string, unrelated to the guid field.
    ''' </summary>
    Public id As String = Guid.NewGuid.ToString

    Public Property Port As Integer
        Get
            Return _port
        End Get
        Set(value As Integer)
            _port = value
        End Set
    End Property

    Public Property Pin1 As ControlType
        Get
            Return _pin1
        End Get
        Set(value As ControlType)
            _pin1 = value
        End Set
    End Property

    Public Property Pin2 As ControlType
        Get
            Return _pin2
        End Get
        Set(value As ControlType)
            _pin2 = value
        End Set
    End Property

    Public Property Pin3 As ControlType
        Get
            Return _pin3
        End Get
        Set(value As ControlType)
            _pin3 = value
        End Set
    End Property

    Public Property Pin4 As ControlType
        Get
            Return _pin4
        End Get
        Set(value As ControlType)
            _pin4 = value
        End Set
    End Property

    Public Property Pin5 As ControlType
        Get
            Return _pin5
        End Get
        Set(value As ControlType)
            _pin5 = value
        End Set
    End Property

    Public Sub New(port As Integer)
        _port = port
        guid = Guid.NewGuid()
    End Sub

    ''' <summary>
    ''' By sequential numbering none is 0, pulse1 to pulse10 are 1 to 10, static1 to static10 are 11
    ''' to 20, and reload is 21.
    ''' </summary>
    Public Enum ControlType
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
    End Enum
End Class
Public Class WSControl
    Inherits AxiaControl

    Public _server As String = ""
    Public type As ControlType = ControlType.none
    ''' <summary>
    ''' This field hides the base id, so a WSControl carries two different GUID strings, and the one
    ''' read depends on the reference type.
    ''' </summary>
    Public id As String = Guid.NewGuid.ToString
    Public Property Control As ControlType
        Get
            Return type
        End Get
        Set(value As ControlType)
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

    ''' <summary>
    ''' Passes the port to the base constructor, which also assigns the new guid.
    ''' </summary>
    Public Sub New(port As Integer)
        MyBase.New(port)
    End Sub
End Class
