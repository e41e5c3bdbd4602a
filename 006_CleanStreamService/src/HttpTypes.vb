Option Compare Text
Imports System.DirectoryServices
Imports System.Security.Cryptography
Imports System.Text

Partial Public Class Http
    Public Delegate Sub LuaCallBackEventHandler(ByVal body As Object, ByVal ip As String, ByVal length As Integer, ByVal port As Integer, ByVal data As Byte())
    Public Delegate Sub AddNewPlayerEventHandler()
    Public Delegate Sub DeletePlayerEventHandler(ByVal guid As String)
    Public Delegate Sub SaveSettingsEventHandler()
    Public Delegate Sub AxiaUpdateEventHandler(ByVal msg As String)

    ''' <summary>
    ''' The web UI's colour theme, stored in Settings.xml (webTheme) as its number.
    ''' </summary>
    Public Enum bootstrapTheme
        light = 0
        dark = 1
    End Enum
End Class

''' <summary>
''' The outcome of an Active Directory login: the searcher that found the account (Nothing when
''' none was found) and the message to report.
''' </summary>
Public Class adGroupResult
    Public ds As DirectorySearcher
    Public [Error] As String = "Login Failed"
End Class

''' <summary>
''' The user a session cookie belongs to.
''' </summary>
Public Class CookieUser
End Class

''' <summary>
''' Settings of the remote server that the web UI reports to; none are kept yet.
''' </summary>
Public Class RemoteServerSettings
End Class

Namespace Global.CSAuth
    ''' <summary>
    ''' Keeps a secret (such as a certificate password) stored so that only this machine can read it
    ''' back: Encode protects it with the machine's data protection key, Decode reverses Encode.
    ''' </summary>
    Public NotInheritable Class PasswordHash
        Private Sub New()
        End Sub

        Public Shared Function Encode(ByVal secret As String) As String
            Dim data = ProtectedData.Protect(Encoding.UTF8.GetBytes(secret), Nothing, DataProtectionScope.LocalMachine)
            Return Convert.ToBase64String(data)
        End Function

        Public Shared Function Decode(ByVal encoded As String) As String
            Dim data = ProtectedData.Unprotect(Convert.FromBase64String(encoded), Nothing, DataProtectionScope.LocalMachine)
            Return Encoding.UTF8.GetString(data)
        End Function
    End Class
End Namespace
