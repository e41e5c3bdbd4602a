Option Compare Text
Imports MimeKit

''' <summary>
''' The mail server and the mail groups that units send their alerts to.
''' </summary>
Public Class EmailSettings
    Public Server As New EmailServer
    Public emailGroups As New List(Of EmailGroup)
End Class

Public Class EmailServer
    Public server As String = ""
    Public port As Integer = 25
    Public auth As Boolean = False
    Public user As String = ""
    Public pass As String = ""
    Public mailfrom As String = ""
    Public sendAudio As Boolean = False
End Class

''' <summary>
''' A named list of addresses; units refer to it by _guid.
''' </summary>
Public Class EmailGroup
    Public groupname As String = ""
    Public _guid As String = Guid.NewGuid.ToString
    Public address As New List(Of String)

    Public Sub New()
    End Sub

    Public Sub New(groupname As String, guid As String)
        Me.groupname = groupname
        If guid <> "" Then _guid = guid
    End Sub
End Class

''' <summary>
''' One alert ready to send: server is the SMTP address (smtp://host:port) that the client connects
''' to, msg the message from mailfrom to every address of the group.
''' </summary>
Public Class EmailMessage
    Public server As Uri
    Public msg As MimeMessage

    Public Sub New(server As String, port As Integer, addresses As List(Of String), mailfrom As String, body As String, subject As String)
        Me.server = New Uri("smtp://" & server & ":" & port)
        msg = New MimeMessage()
        msg.From.Add(MailboxAddress.Parse(mailfrom))
        For Each a In addresses
            msg.To.Add(MailboxAddress.Parse(a))
        Next
        msg.Subject = subject
        msg.Body = New TextPart("plain") With {.Text = body}
    End Sub
End Class
