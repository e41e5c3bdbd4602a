''' <summary>
''' Plain data records for web users, API clients and SSL certificates. Each constructor sets _guid
''' to a fresh GUID string, so every new instance gets its own key, while Id stays 0 until assigned.
''' </summary>
Public Class csuser
    Public Property _guid As String
    Public Property Username As String
    Public Property Password As String
    Public Property Id As Integer
    Public Property isAdmin As Boolean = False
    Public Property adUser As Boolean = False

    ''' <summary>
    ''' All of the user's players are held in one string.
    ''' </summary>
    Public Property players As String
    Public Sub New()
        _guid = Guid.NewGuid().ToString()
    End Sub

    ''' <summary>
    ''' Here adGroup is a Boolean flag, whereas RPCookie.adGroup holds a string.
    ''' </summary>
    Public Property adGroup As Boolean = False
End Class

Public Class apiuser
    Public Property _guid As String
    Public Property ClientID As String
    Public Property Secret As String
    Public Property Id As Integer
    ''' <summary>
    ''' A new API client may read but not write until Write is set.
    ''' </summary>
    Public Property Read As Boolean = True
    Public Property Write As Boolean = False
    Public Sub New()
        _guid = Guid.NewGuid().ToString()
    End Sub

End Class


Public Class sslcertificates
    Public Property _guid As String
    Public Property Filename As String
    Public Property Password As String
    Public Property Id As Integer
    Public Property CommonName As String
    Public Property Organization As String
    Public Property Issuer As String
    Public Property IssueDate As DateTime
    Public Property ExpirationDate As DateTime
    Public Property KeyUsage As String
    Public Property EncryptionStrength As Integer
    Public Property SignatureAlgorithm As String
    Public Property SerialNumber As String
    Public Property Status As String
    ''' <summary>
    ''' New certificate records start inactive.
    ''' </summary>
    Public Property isActive As Boolean = False

    Public Sub New()
        _guid = Guid.NewGuid().ToString()
    End Sub
End Class
