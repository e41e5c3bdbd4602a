' Holds state objects for the service: a server group entry, licence state, Axia GPIO connection
' status and a fingerprinted file asset. Licence raises DisableCheckTimer when its timer is
' switched off. AxiaGPIO counts connection attempts and turns Axia use off after too many. Option
' Compare Text makes the string comparisons in this file case-insensitive.
Option Compare Text
Imports System.Management
Imports Newtonsoft.Json

Public Class WSServerGroup
    Public groupname As String = ""
    Public name As String = ""
    Public _guid As String
    Public sliocount As Integer = 192
    Public model As String = ""
    Public version As String = ""
    Public Sub New(ByVal groupname As String, ByVal _guid As String, ByVal friendlyname As String)
        ' Because VB compares Nothing as an empty string, both an empty and a Nothing guid get a
        ' freshly generated GUID; any other value is kept as given.
        If _guid = "" Then
            Me._guid = System.Guid.NewGuid.ToString
        Else
            Me._guid = _guid
        End If
        name = friendlyname
        Me.groupname = groupname
    End Sub
End Class

Public Class Licence
    Public tlli As TreeksLicensingLibrary2.EasyIntegration.TLLInterface
    Public Event DisableCheckTimer()
    Public PlayerCount As Integer = 0
    Public ProcessorCount As Integer = 0
    Public loginpassword As String = ""
    Public isValid As Boolean = False
    Public _disabletimer As Boolean = False
    ''' <summary>
    ''' Evaluated on every read by passing tlli to the helper; nothing is cached here.
    ''' </summary>
    ReadOnly Property DelayedManifestCount As Integer
        Get
            Return Helpers.GetDelayedManifestCount(tlli)
        End Get
    End Property

    Public Property DisableTimer As Boolean
        Get
            Return _disabletimer
        End Get
        Set(ByVal value As Boolean)
            ' The setter never stores value, so _disabletimer keeps its current value; assigning
            ' True only raises DisableCheckTimer, and assigning False does nothing.
            If value = True Then
                RaiseEvent DisableCheckTimer()
            End If
        End Set
    End Property
End Class
Public Class AxiaGPIO
    Public ngpo As Integer = 0
    Public ngpi As Integer = 0
    Public nsrc As String = ""
    Public ndst As String = ""
    Public devn As String = ""
    Public sysv As String = ""
    Public lwrp As String = ""
    Public _axiaconnected = False
    Public guid As Guid = Guid.NewGuid
    Public useAxia As Boolean = True
    Private _connectCounter As Integer = 0
    Public Property connectCounter As Integer
        Get
            Return _connectCounter
        End Get
        Set(ByVal value As Integer)
            ' The setter adds the assigned value instead of replacing it, so assigning 1 counts
            ' one attempt. When the total exceeds connectMax (10 by default), useAxia becomes
            ' False and the counter restarts at 0. For example, the eleventh assignment of 1 gives
            ' 11 > 10.
            _connectCounter += value
            If _connectCounter > connectMax Then
                useAxia = False
                _connectCounter = 0
            End If
        End Set
    End Property
    Public connectMax As Integer = 10
    Public _connection As TCPConnection
    Public Sub AddConnection(ByRef tcpconnection As TCPConnection)
        _connection = tcpconnection
    End Sub
    ''' <summary>
    ''' Resets only the reported status fields; connection, guid, useAxia and the attempt counter
    ''' are left untouched.
    ''' </summary>
    Public Sub ClearStatus()
        ngpo = 0
        ngpi = 0
        nsrc = ""
        ndst = ""
        devn = ""
        sysv = ""
        lwrp = ""
    End Sub
    Public Property connection As TCPConnection
        Get
            Return _connection
        End Get
        Set(ByVal value As TCPConnection)
            _connection = value
        End Set
    End Property

    Public Property AxiaConnected As Boolean
        Get
            Return _axiaconnected
        End Get
        Set(ByVal value As Boolean)
            _axiaconnected = value
        End Set
    End Property
End Class
Public Class EncoderUnitSettings
End Class
Public Class ReloadSettings
    Public EncoderUnits As List(Of EncoderUnit)
    Public reload As Boolean
End Class
Public Class FingerPrintAsset
    Public fileinfo As System.IO.FileSystemInfo
    Public id As Guid
    Public name As String
    ''' <summary>
    ''' Left untyped so any hash object can be stored, and excluded from JSON serialization.
    ''' </summary>
    <JsonIgnoreAttribute> Public hash
    Public Sub New(ByVal hash As Object, ByVal fileinfo As System.IO.FileSystemInfo, ByVal id As Guid)
        Me.hash = hash
        Me.fileinfo = fileinfo
        Me.id = id
        ' fileinfo must not be Nothing, since its Name is read here.
        Me.name = Me.fileinfo.Name
    End Sub
End Class
