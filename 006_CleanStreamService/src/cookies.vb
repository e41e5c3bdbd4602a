Option Explicit On

Imports System.Security.Cryptography
Imports WebSocketSharp.Net
Imports Ember.Logging
Imports System.Xml.XPath
''' <summary>
''' Pairs a request's cookie collection with the session state resolved from it. The defaults
''' describe an anonymous visitor: not logged in, not admin, no user and empty endpoint and session
''' strings.
''' </summary>
Public Class ExtendedCookie
    Public cookie As CookieCollection
    Public rpuser As CookieUser = Nothing
    Public user As csuser = Nothing
    Public isLoggedin As Boolean = False
    Public isAdmin As Boolean = False
    Public remoteEndPoint As String = ""
    Public sessionid As String = ""
    ''' <summary>
    ''' Unlike the other fields, guid has no initializer and is Nothing until assigned.
    ''' </summary>
    Public guid As String
End Class

''' <summary>
''' Carries the same session fields as ExtendedCookie, but wraps an outgoing response instead of
''' incoming cookies.
''' </summary>
Public Class DordaTroHttpListnerResponse
    Public response As WebSocketSharp.Net.HttpListenerResponse
    Public rpuser As CookieUser = Nothing
    Public user As csuser = Nothing
    Public isLoggedin As Boolean = False
    Public isAdmin As Boolean = False
    Public remoteEndPoint As String = ""
    Public sessionid As String = ""

    ''' <summary>
    ''' Only the response is set. The session fields keep their anonymous defaults until filled in.
    ''' </summary>
    Public Sub New(response As WebSocketSharp.Net.HttpListenerResponse)
        Me.response = response
    End Sub
End Class


''' <summary>
''' Record for a stored login cookie holding username, password hash, selector hash, expiry, session
''' id and AD group. By default it grants Read but not Write.
''' </summary>
Public Class RPCookie
#Disable Warning IDE0054 ' Use compound assignment
    Public Property Id As Integer
    Public Property Read As Boolean = True
    Public Property Write As Boolean = False


    Private _username As String = ""

    Private _passwordhash As String = ""

    Private _selector_hash As String = ""
    ''' <summary>
    ''' Backing strings start as empty strings, not Nothing, so the getters return "" on a new
    ''' instance.
    ''' </summary>
    Private _isExpired As Boolean = False
    Private _Expiry As String = ""
    Private _session_id As String = ""
    Private _adGroup As String = ""

    Public Property adGroup() As String
        Get
            Return _adGroup

        End Get
        Set(value As String)
            _adGroup = value

        End Set
    End Property

    Public Property Username() As String
        Get
            Return _username
        End Get
        Set(value As String)
            _username = value
        End Set
    End Property

    Public Property PasswordHash() As String
        Get
            Return _passwordhash
        End Get
        Set(ByVal value As String)
            _passwordhash = value
        End Set
    End Property

    Public Property SelectorHash() As String
        Get
            Return _selector_hash
        End Get
        Set(ByVal value As String)
            _selector_hash = value
        End Set
    End Property

    ''' <summary>
    ''' A stored flag that the caller sets. It is not computed from Expirey.
    ''' </summary>
    Public Property isExpired() As Boolean
        Get
            Return _isExpired
        End Get
        Set(ByVal value As Boolean)
            _isExpired = value
        End Set
    End Property

    ''' <summary>
    ''' The expiry is kept as text, and nothing here parses or checks it.
    ''' </summary>
    Public Property Expirey() As String
        Get
            Return _Expiry
        End Get
        Set(value As String)
            _Expiry = value
        End Set
    End Property

    Public Property SessionID() As String
        Get
            Return _session_id
        End Get
        Set(value As String)
            _session_id = value
        End Set
    End Property
#Enable Warning IDE0054 ' Use compound assignment
End Class
