Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Collections.Concurrent
Imports CleanStreamService
Imports NAudio.Wave
Imports Xunit

''' <summary>
''' Issue 16: a unit's playback-stopped alert and Lua's Email reach an e-mail group through the
''' configured SMTP server; with auth on the sender logs in; an unreachable server is logged.
''' </summary>
Public Class EmailTests

    ''' <summary>One mail as the SMTP listener took it.</summary>
    Friend Class ReceivedMail
        ''' <summary>
        ''' User and password from AUTH PLAIN, written as "user:password"; it is Nothing when the
        ''' client sent the mail without logging in.
        ''' </summary>
        Public Login As String
        ''' <summary>
        ''' One entry for each RCPT line, in the order the client sent them.
        ''' </summary>
        Public Recipients As New List(Of String)
        Public Message As MimeKit.MimeMessage
    End Class

    ''' <summary>
    ''' A small SMTP server on 127.0.0.1 (free port): EHLO, AUTH PLAIN, MAIL, RCPT, DATA, QUIT.
    ''' </summary>
    Friend Class SmtpListener
        Implements IDisposable
        ''' <summary>
        ''' Port 0 lets the system pick a free port, which Port reads back after Start.
        ''' </summary>
        Private ReadOnly listener As New TcpListener(IPAddress.Loopback, 0)
        ''' <summary>
        ''' The serving thread fills this collection and Take drains it from the test thread.
        ''' </summary>
        Public ReadOnly Mails As New BlockingCollection(Of ReceivedMail)

        Public Sub New()
            listener.Start()
            ' A background thread, so a listener left running does not keep the test process
            ' alive.
            Dim t As New Thread(AddressOf Serve) With {.IsBackground = True}
            t.Start()
        End Sub

        Public ReadOnly Property Port As Integer
            Get
                Return CType(listener.LocalEndpoint, IPEndPoint).Port
            End Get
        End Property

        ''' <summary>
        ''' Mails come out in the order their DATA ended; the test fails if none arrives within 10
        ''' s.
        ''' </summary>
        Public Function Take() As ReceivedMail
            Dim mail As ReceivedMail = Nothing
            Assert.True(Mails.TryTake(mail, 10000), "no mail reached the SMTP server")
            Return mail
        End Function

        Private Sub Serve()
            Try
                While True
                    ' Clients are served one at a time: the next connection is accepted only after
                    ' this one sends QUIT or closes.
                    Using client = listener.AcceptTcpClient(), stream = client.GetStream()
                        ' A client that falls silent makes ReadLine throw after 10 s instead of
                        ' holding the thread forever.
                        stream.ReadTimeout = 10000
                        Dim reader As New StreamReader(stream, Encoding.ASCII)
                        Dim writer As New StreamWriter(stream, Encoding.ASCII) With {.NewLine = vbCrLf, .AutoFlush = True}
                        Dim mail As New ReceivedMail
                        writer.WriteLine("220 localhost ESMTP")
                        Dim line As String = reader.ReadLine()
                        While line IsNot Nothing
                            Dim verb As String = line.Split(" "c)(0).ToUpperInvariant()
                            If verb = "EHLO" OrElse verb = "HELO" Then
                                ' The EHLO reply has two lines and advertises PLAIN as the only
                                ' AUTH mechanism.
                                writer.WriteLine("250-localhost" & vbCrLf & "250 AUTH PLAIN")
                            ElseIf verb = "AUTH" Then
                                Dim parts = line.Split(" "c)
                                ' AUTH PLAIN may carry the base64 credentials on the same line.
                                ' When it does not, the server sends an empty 334 challenge and
                                ' reads them from the next line.
                                Dim response As String = If(parts.Length > 2, parts(2), Nothing)
                                If response Is Nothing Then
                                    writer.WriteLine("334 ")
                                    response = reader.ReadLine()
                                End If
                                ' The decoded form is authzid, NUL, user, NUL, password. With an
                                ' empty authzid, TrimStart drops the leading NUL and the remaining
                                ' NUL becomes a colon, so "\0user\0pass" gives "user:pass".
                                mail.Login = Encoding.UTF8.GetString(Convert.FromBase64String(response)).TrimStart(ChrW(0)).Replace(ChrW(0), ":")
                                writer.WriteLine("235 2.7.0 Authentication successful")
                            ElseIf verb = "RCPT" Then
                                ' Keeps what follows the first "<" and drops a trailing ">", so
                                ' "RCPT TO:<a@localhost>" gives "a@localhost".
                                mail.Recipients.Add(line.Substring(line.IndexOf("<") + 1).TrimEnd(">"c))
                                writer.WriteLine("250 OK")
                            ElseIf verb = "DATA" Then
                                writer.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                                Dim data As New StringBuilder
                                Dim dataline As String = reader.ReadLine()
                                ' A lone dot ends the data. A line that starts with two dots was
                                ' dot-stuffed by the client, and one of the dots is removed.
                                While dataline <> "."
                                    data.Append(If(dataline.StartsWith(".."), dataline.Substring(1), dataline)).Append(vbCrLf)
                                    dataline = reader.ReadLine()
                                End While
                                ' The collected lines are parsed as a MIME message, so tests can
                                ' read its subject and text body.
                                mail.Message = MimeKit.MimeMessage.Load(New MemoryStream(Encoding.UTF8.GetBytes(data.ToString())))
                                Mails.Add(mail)
                                ' A fresh mail starts for the next transaction on the same
                                ' connection; it keeps the login, because a login holds for the
                                ' whole session.
                                mail = New ReceivedMail With {.Login = mail.Login}
                                writer.WriteLine("250 OK")
                            ElseIf verb = "QUIT" Then
                                writer.WriteLine("221 Bye")
                                Exit While
                            Else
                                ' MAIL, RSET, NOOP and every other verb are accepted without being
                                ' recorded.
                                writer.WriteLine("250 OK")
                            End If
                            line = reader.ReadLine()
                        End While
                    End Using
                End While
            Catch ex As Exception
                ' The listener was stopped.
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' Stopping the listener makes the blocked AcceptTcpClient throw, and that ends the
            ' serving thread through its Catch.
            listener.Stop()
        End Sub
    End Class

    ''' <summary>
    ''' The unit's emailGroup setting points to the mail group by this guid.
    ''' </summary>
    Private Const GroupId As String = "6f1c1a52-0000-4000-8000-0000000000aa"

    ''' <summary>
    ''' Starts the service with the SMTP server on smtpPort (auth with csuser/s3cret when auth is
    ''' on) and the e-mail group "ops" of two addresses; loads the unit "Studio", whose group it is,
    ''' through LoadPlayerSettings.
    ''' </summary>
    Private Shared Function StartWithUnit(svc As TestService, smtpPort As Integer, Optional auth As Boolean = False) As EncoderUnit
        ' The settings file is edited before StartService so that the service reads the mail
        ' server and the group when it starts; the user and password are written even when auth is
        ' off.
        WriteSettings(Sub(d)
                          Dim g = d.SelectSingleNode("/configuration/globalSettings")
                          g.SelectSingleNode("mailServer").InnerText = "127.0.0.1"
                          g.SelectSingleNode("mailPort").InnerText = smtpPort.ToString
                          g.SelectSingleNode("mailAuth").InnerText = auth.ToString
                          g.SelectSingleNode("mailUser").InnerText = "csuser"
                          g.SelectSingleNode("mailPass").InnerText = "s3cret"
                          g.SelectSingleNode("mailFrom").InnerText = "cleanstream@localhost"
                          g.SelectSingleNode("mailGroups").InnerXml = "<mailGroup><name>ops</name><guid>" & GroupId & "</guid><addresss><address>a@localhost</address><address>b@localhost</address></addresss></mailGroup>"
                      End Sub)
        svc.StartService()
        ' The unit gets an RTP input on a free UDP port with no sender. Only its alert path is
        ' used.
        Return LoadUnits(svc, "<EncoderUnit><FriendlyName>Studio</FriendlyName><AudioInputMode>RTP</AudioInputMode><AudioInput><Type>RTP</Type><BindAddress>127.0.0.1</BindAddress>" &
                         "<MulticastAddress></MulticastAddress><MulticastPort>" & FreeUdpPort() & "</MulticastPort></AudioInput><Settings><PlayerID>1</PlayerID><emailGroup>" & GroupId & "</emailGroup></Settings></EncoderUnit>").Single()
    End Function

    <Fact>
    Public Sub PlaybackStoppedAlertReachesEveryAddressOfTheGroup()
        Dim svc As New TestService()
        Using smtp As New SmtpListener()
            Try
                ' The handler the unit's wave player raises when playback stops.
                StartWithUnit(svc, smtp.Port).ErrorPlayBackStopped(Nothing, New StoppedEventArgs())

                Dim mail = smtp.Take()
                Assert.Equal({"a@localhost", "b@localhost"}, mail.Recipients)
                ' With auth off, the sender must not log in at all.
                Assert.Null(mail.Login)
                Assert.Equal("Player - Studio PlayBackStopped:", mail.Message.Subject)
                ' Carriage returns are removed from both texts so that CRLF line ends in the mail
                ' and any in the helper's text compare equal.
                Dim expected As String = Helpers.BuildNotificationBody("Playback Stopped", "Studio").Replace(vbCr, "")
                Dim body As String = mail.Message.TextBody.Replace(vbCr, "")
                ' The body ends with the time it was made.
                Assert.StartsWith(expected.Substring(0, expected.IndexOf("Time: ")), body)
                ' Only the date of the time stamp is checked, since the exact time differs between
                ' building the expected text and sending the mail.
                Assert.Contains("Time: " & DateTime.Now.ToString("yyyy-MM-dd"), body)
            Finally
                svc.StopService()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub WithAuthTheAlertAndLuaEmailLogInWithTheConfiguredUser()
        Dim svc As New TestService()
        Using smtp As New SmtpListener()
            Try
                ' With auth on, the alert's sender logs in with the user and password from the
                ' settings.
                StartWithUnit(svc, smtp.Port, auth:=True).ErrorPlayBackStopped(Nothing, New StoppedEventArgs())
                Assert.Equal("csuser:s3cret", smtp.Take().Login)

                ' The Lua Email function takes a subject, a body and a group name. Here the group
                ' is found by its name "ops", while the unit refers to it by guid.
                svc.luaEngine.AddScript(New LuaEngine.ScriptState With {.Name = "mailtest", .FunctionName = "mailtest",
                                        .Script = "function mailtest() Email('Lua alert', 'From Lua', 'ops') end"})
                Assert.True(svc.luaEngine.RunScript("mailtest"))
                Dim mail = smtp.Take()
                Assert.Equal("csuser:s3cret", mail.Login)
                Assert.Equal({"a@localhost", "b@localhost"}, mail.Recipients)
                Assert.Equal("Lua alert", mail.Message.Subject)
                ' TrimEnd drops the line ending that the body carries inside the message.
                Assert.Equal("From Lua", mail.Message.TextBody.TrimEnd())
            Finally
                svc.StopService()
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub UnreachableServerIsLoggedAndTheUnitGoesOn()
        Dim svc As New TestService()
        ' A port that was free a moment ago and has no listener, so connections to it are refused.
        Dim closed As Integer = FreePort()
        Try
            Dim unit = StartWithUnit(svc, closed)
            ' An in-memory appender on the service logger collects the events for the check below.
            Dim log As New log4net.Appender.MemoryAppender()
            CType(CleanStream.logger.Logger, log4net.Repository.Hierarchy.Logger).AddAppender(log)
            unit.ErrorPlayBackStopped(Nothing, New StoppedEventArgs())
            ' WaitFor polls until the error event appears, so an event logged from another thread
            ' is still seen.
            Assert.True(WaitFor(Function() log.GetEvents().Any(Function(e) e.Level Is log4net.Core.Level.Error AndAlso
                                                                         e.RenderedMessage.Contains("SendMail to smtp://127.0.0.1:" & closed & "/ failed"))),
                        "the failed send is logged as an error")

            ' The unit stays loaded, and its next alert goes out once the server can be reached.
            Using smtp As New SmtpListener()
                ' Pointing the unit's own mail settings at the new listener is enough for its next
                ' alert, with no reload of the unit.
                unit.EmailServerSettings.Server.port = smtp.Port
                ' The same instance is still the only unit, so the failed send neither dropped it
                ' nor loaded it again.
                Assert.Same(unit, svc.EncoderUnits.Single())
                unit.ErrorPlayBackStopped(Nothing, New StoppedEventArgs())
                Assert.Equal({"a@localhost", "b@localhost"}, smtp.Take().Recipients)
            End Using
        Finally
            svc.StopService()
        End Try
    End Sub
End Class
