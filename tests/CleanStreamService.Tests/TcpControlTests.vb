Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports CleanStreamService
Imports Xunit

''' <summary>
''' Issue 13: the TCP control protocol (tcpServer, tcpControl) and the TCP and UDP data ports.
''' </summary>
Public Class TcpControlTests

    ''' <summary>A client of a line protocol: Ask sends a command and reads the reply.</summary>
    Private Class LineClient
        Implements IDisposable
        ''' <summary>
        ''' Each LineClient owns exactly this one connection, which Dispose closes; it starts
        ''' unconnected and the constructor connects it.
        ''' </summary>
        Private ReadOnly client As New TcpClient()

        Public Sub New(port As Integer)
            ' Connect is synchronous, so the socket is connected from the client's side when the
            ' constructor returns, but the server may not have registered it yet; tests that need
            ' the server's view wait on its client lists.
            client.Connect(IPAddress.Loopback, port)
        End Sub

        Public Sub Send(text As String)
            ' ASCII encoding adds no line ending; callers append vbCrLf themselves, and Ask does
            ' it for them.
            Dim data = Encoding.ASCII.GetBytes(text)
            client.GetStream().Write(data, 0, data.Length)
        End Sub

        ''' <summary>What arrives until it holds expected and ends a line, or 5 s pass.</summary>
        Public Function ReadUntil(expected As String) As String
            ' Text accumulates across reads because one reply can arrive in several pieces, e.g.
            ' "STATUS GET ENCODERS\r\nBEGIN\r\n" first and "ID=1 NAME=Studio\r\nEND\r\n" later.
            Dim text As String = ""
            ' Replies longer than 8192 bytes just take more passes of the loop.
            Dim buffer(8191) As Byte
            Dim sw = Stopwatch.StartNew()
            ' Reading goes on until the expected text is present and the text ends in LF, so a
            ' reply cut mid-line keeps being read; after 5000 ms whatever arrived is returned, and
            ' a missing reply fails the caller's assertion instead of hanging the test.
            While Not (text.Contains(expected) AndAlso text.EndsWith(vbLf)) AndAlso sw.ElapsedMilliseconds < 5000
                ' Read is only called when bytes are waiting, so it never blocks past the
                ' deadline; otherwise the loop sleeps 20 ms and checks again.
                If client.Available > 0 Then
                    ' Only the count Read returns is decoded; one read can also pick up a
                    ' following reply if the server sent both back to back.
                    text &= Encoding.ASCII.GetString(buffer, 0, client.GetStream().Read(buffer, 0, buffer.Length))
                Else
                    Thread.Sleep(20)
                End If
            End While
            Return text
        End Function

        ''' <summary>
        ''' Bytes received but not yet read; a test reads 0 here to show that nothing arrived.
        ''' </summary>
        Public ReadOnly Property Available As Integer
            Get
                Return client.Available
            End Get
        End Property

        ''' <summary>
        ''' Anything still unread from an earlier command comes back in front of this reply, so
        ''' tests that ignore a reply still call Ask to drain it.
        ''' </summary>
        Public Function Ask(command As String, expected As String) As String
            Send(command & vbCrLf)
            Return ReadUntil(expected)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            client.Close()
        End Sub
    End Class

    ''' <summary>
    ''' The started service with one unit "Studio" (RTP input, player 1) loaded through
    ''' LoadPlayerSettings; with hlsDir, the unit's HLS packager (id 1001, 1 s MP3 segments)
    ''' writes to that folder while an RtpSender sends the unit silence. Port is the service's
    ''' TCPControlPort.
    ''' </summary>
    Private Class ControlRig
        Implements IDisposable
        Public ReadOnly Svc As New TestService()
        Public ReadOnly Port As Integer
        Public ReadOnly Unit As EncoderUnit
        Private rtp As RtpSender

        Public Sub New(Optional hlsDir As String = Nothing)
            ' The settings are written before StartService so that the started service reads them;
            ' the control port is the tcpControl value of the document WriteSettings returns.
            Port = CInt(Setting(WriteSettings(AddressOf SetPassword), "tcpControl"))
            Svc.StartService()
            ' A fresh UDP port for the unit's RTP input, which the RtpSender below sends to.
            Dim rtpPort As Integer = FreeUdpPort()
            ' Without hlsDir the fragment is empty and the unit gets no HLS section; with it, one
            ' MP3 encoder at 128000 and one enabled FILE output into hlsDir, with 1 s segments so
            ' new segments show up quickly.
            Dim hls = If(hlsDir Is Nothing, "", "<hlsPackageManager><Name>Studio</Name><Id>1001</Id><MediaSegmentDuration>1</MediaSegmentDuration>" &
                "<Encoders><Encoder><CodecProfile>MP3</CodecProfile><Bitrate>128000</Bitrate></Encoder></Encoders>" &
                "<Outputs><Output><Type>FILE</Type><Directory>" & hlsDir & "</Directory><Enabled>True</Enabled><FriendlyName>folder</FriendlyName></Output></Outputs></hlsPackageManager>")
            ' Single makes the rig fail unless loading yields exactly one unit.
            Unit = LoadUnits(Svc, "<EncoderUnit><FriendlyName>Studio</FriendlyName><AudioInputMode>RTP</AudioInputMode>" &
                "<AudioInput><FriendlyName>Studio</FriendlyName><Type>RTP</Type><BindAddress>127.0.0.1</BindAddress><MulticastAddress>239.192.0.32</MulticastAddress><MulticastPort>" & rtpPort & "</MulticastPort></AudioInput>" &
                "<Settings><PlayerID>1</PlayerID><AudioDelay>0</AudioDelay></Settings>" & hls & "</EncoderUnit>").Single()
            ' Audio is only sent when there is an HLS packager that needs it to cut segments.
            If hlsDir IsNot Nothing Then rtp = New RtpSender(rtpPort, 0, 0)
            ' Asserting here means no test sends a command before the control server accepts
            ' connections.
            Assert.True(WaitFor(Function() Listens(Port)), "the TCP control server listens")
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The sender is stopped before the service so the service no longer receives packets
            ' while it shuts down.
            If rtp IsNot Nothing Then rtp.Dispose()
            Svc.StopService()
        End Sub
    End Class

    ' Job 1: a client logs in and gets the encoder list and a unit's items.
    <Fact>
    Public Sub ClientLogsInAndGetsEncodersAndUnitItems()
        Using rig As New ControlRig(), c As New LineClient(rig.Port)
            ' The reply is exactly one line; any extra text read with it would fail Assert.Equal.
            Assert.Equal("USER LOGGED IN" & vbCrLf, c.Ask(TcpLogin, "LOGGED IN"))
            ' The list is framed by BEGIN and END with one line per unit, here ID 1, the unit's
            ' PlayerID.
            Assert.Equal("STATUS GET ENCODERS" & vbCrLf & "BEGIN" & vbCrLf & "ID=1 NAME=Studio" & vbCrLf & "END" & vbCrLf, c.Ask("GET ENCODERS", "END"))
            ' Several items go comma-separated in one GET and come back as one reply.
            Dim items = c.Ask("GET ENCODER_1.TCPCONTROLPORT,WAVEOUTDEVICE,PACKAGERS,TCPDATAPORT,DATAPORT", "DATAPORT" & vbCrLf)
            Assert.StartsWith("STATUS ENCODER_1." & vbCrLf & "BEGIN" & vbCrLf, items)
            Assert.Contains("PORT=" & rig.Port & vbCrLf, items)
            ' With no hlsDir the unit has no packagers, so the PACKAGERS block is BEGIN directly
            ' followed by END, and the comma joins it to the next item.
            Assert.Contains(",PACKAGERS" & vbCrLf & "BEGIN" & vbCrLf & "END,", items)
            Assert.EndsWith(",DATAPORT" & vbCrLf & "BEGIN" & vbCrLf & "END" & vbCrLf, items)

            ' A unit's status line reaches every client.
            c.Send("SET ENCODER_1.WAVEINDEVICE=Line 1" & vbCrLf)
            ' The SET addressed to ENCODER_1 comes back as PLAYER_1, the same unit under its
            ' player ID, and the client that sent it receives the status line too.
            Assert.Equal("STATUS PLAYER_1.WAVEINDEVICE=Line 1" & vbCrLf, c.ReadUntil("Line 1"))
        End Using
    End Sub

    ' DEL ...TCPCONTROLPORT stops the control server on that port, as its reply says.
    <Fact>
    Public Sub DelTcpControlPortStopsThatServer()
        Using rig As New ControlRig(), c As New LineClient(rig.Port)
            ' The reply is not checked, but Ask reads it so it does not prefix the next reply.
            c.Ask(TcpLogin, "LOGGED IN")
            Assert.Equal("STATUS TCPCONTROLPORT " & rig.Port & " DELETED" & vbCrLf, c.Ask("DEL ENCODER_1.TCPCONTROLPORT=" & rig.Port, "DELETED"))
            ' Checked without waiting: the listener is expected to be closed by the time DELETED
            ' arrives.
            Assert.False(Listens(rig.Port))
            ' The client already connected still gets answers after its server stopped listening;
            ' only the PORT line is gone.
            Assert.DoesNotContain("PORT=" & rig.Port & vbCrLf, c.Ask("GET ENCODER_1.TCPCONTROLPORT", "END"))
            ' Deleting the same port a second time is refused.
            Assert.Contains("DEL FAILED", c.Ask("DEL ENCODER_1.TCPCONTROLPORT=" & rig.Port, "FAILED"))
        End Using
    End Sub

    ''' <summary>The last line of the playlist that match takes; Nothing while it can't be read.</summary>
    Private Shared Function LastPlaylistLine(playlist As String, match As Func(Of String, Boolean)) As String
        Try
            ' LastOrDefault returns Nothing when no line matches, as for a playlist with no
            ' entries yet.
            Return File.ReadAllLines(playlist).LastOrDefault(match)
        Catch ex As IOException
            ' A playlist that is missing or held open while the service writes it raises an
            ' IOException (its not-found exceptions derive from it), and Nothing lets the caller's
            ' wait try again.
            Return Nothing
        End Try
    End Function

    ' Job 2: SET ...METADATA reaches the unit's HLS packager, and its title shows in the playlist.
    <Fact>
    Public Sub MetadataTitleReachesThePlaylist()
        ' The "N" format gives 32 hex digits without hyphens, so each run gets its own folder.
        Dim dir = Path.Combine(Path.GetTempPath(), "cs-tcp-" & Guid.NewGuid.ToString("N"))
        Using rig As New ControlRig(dir), c As New LineClient(rig.Port)
            Dim packager = rig.Unit.HLSPackageManager
            ' The playlist lies in the output folder, named after the packager's single encoder.
            Dim playlist = Path.Combine(dir, packager.Encoders.Single().Name & ".m3u8")
            Dim lastTitle = Function()
                                Dim extinf = LastPlaylistLine(playlist, Function(l) l.StartsWith("#EXTINF:"))
                                ' The title follows the first comma, e.g. "#EXTINF:1.0,Artist -
                                ' Song" gives "Artist - Song"; with no comma IndexOf is -1 and the
                                ' whole line comes back.
                                Return If(extinf Is Nothing, Nothing, extinf.Substring(extinf.IndexOf(",") + 1))
                            End Function
            ' A first EXTINF line is awaited before the title is sent, so the change can show in a
            ' later segment.
            Assert.True(WaitFor(Function() lastTitle() IsNot Nothing), "the unit writes its playlist")
            c.Ask(TcpLogin, "LOGGED IN")
            ' The value carries spaces and names the packager by 1001, the Id the rig gives it.
            c.Send("SET ENCODER_1.METADATA=KEY=TITLE VALUE=Artist - Song PACKAGER=1001" & vbCrLf)
            ' The packager stores the title first; only a segment written after that carries it in
            ' the playlist.
            Assert.True(WaitFor(Function() packager.GetMetadata("TITLE") = "Artist - Song"), "the title reaches the packager")
            Assert.True(WaitFor(Function() lastTitle() = "Artist - Song"), "the title shows in the playlist")
        End Using
        ' Deleting after the Using block means the service has stopped and no longer writes into
        ' the folder.
        Directory.Delete(dir, True)
    End Sub

    ' Issue 20 job 2: SET ...OPENDEVICES reopens the unit's input, and its HLS segments keep coming.
    <Fact>
    Public Sub OpenDevicesKeepsTheUnitsAudioGoing()
        Dim dir = Path.Combine(Path.GetTempPath(), "cs-tcp-" & Guid.NewGuid.ToString("N"))
        Using rig As New ControlRig(dir), c As New LineClient(rig.Port)
            Dim playlist = Path.Combine(dir, rig.Unit.HLSPackageManager.Encoders.Single().Name & ".m3u8")
            ' Segment lines are the non-empty ones that do not start with "#"; tags and comments
            ' do.
            Dim lastSegment = Function() LastPlaylistLine(playlist, Function(l) l <> "" AndAlso Not l.StartsWith("#"))
            Assert.True(WaitFor(Function() lastSegment() IsNot Nothing), "the unit writes its playlist")
            c.Ask(TcpLogin, "LOGGED IN")
            ' The wait for a reply containing OPENDEVICES ensures the reopen was handled before
            ' segments are watched.
            c.Ask("SET ENCODER_1.OPENDEVICES", "OPENDEVICES")
            For i = 1 To 2
                ' seen is taken anew each pass, so two successive new segments are required after
                ' the reopen, not just one.
                Dim seen = lastSegment()
                Assert.True(WaitFor(Function() lastSegment() <> seen), "segment " & i & " after " & seen)
            Next
        End Using
        Directory.Delete(dir, True)
    End Sub

    ' Job 3: ADD ...TCPDATAPORT opens a port that relays between its clients; DEL closes it.
    <Fact>
    Public Sub TcpDataPortRelaysBetweenClientsUntilDeleted()
        Using rig As New ControlRig(), c As New LineClient(rig.Port)
            c.Ask(TcpLogin, "LOGGED IN")
            Dim port = FreePort()
            ' A second data port lets the test show that messages stay within one port.
            Dim other = FreePort()
            Assert.Equal("STATUS TCPDATAPORT " & port & " ADDED" & vbCrLf, c.Ask("ADD ENCODER_1.TCPDATAPORT=" & port, "ADDED"))
            Assert.Contains("ADDED", c.Ask("ADD ENCODER_1.TCPDATAPORT=" & other, "ADDED"))
            ' Port 0 lets the system pick a free port, and the running listener keeps it taken so
            ' the ADD on it must fail.
            Dim busy As New TcpListener(IPAddress.Loopback, 0)
            busy.Start()
            Dim busyPort = CType(busy.LocalEndpoint, IPEndPoint).Port
            Assert.Equal("STATUS TCPDATAPORT " & busyPort & " FAILED" & vbCrLf, c.Ask("ADD ENCODER_1.TCPDATAPORT=" & busyPort, "FAILED"))
            ' The listener is released once the FAILED reply is checked.
            busy.Stop()
            Using a As New LineClient(port), b As New LineClient(port), elsewhere As New LineClient(other)
                ' Three connections in all (two on port, one on other) must be registered before
                ' sending, or b might not yet be among the relay's receivers.
                Assert.True(WaitFor(Function() rig.Unit.GetTcpDataPorts().Sum(Function(s) s.connectedclients.Count) = 3))
                a.Send("CART 1234" & vbCrLf)
                ' b receives exactly the line a sent.
                Assert.Equal("CART 1234" & vbCrLf, b.ReadUntil("CART"))
                ' Nothing crosses to the clients of another data port.
                Thread.Sleep(200)
                Assert.Equal(0, elsewhere.Available)
            End Using
            ' The Using block above has closed the three clients before the port is deleted.
            Assert.Equal("STATUS TCPDATAPORT " & port & " DELETED" & vbCrLf, c.Ask("DEL ENCODER_1.TCPDATAPORT=" & port, "DELETED"))
            Assert.False(Listens(port))
            ' As with the control port, a second DEL of the same data port is refused.
            Assert.Contains("DEL FAILED", c.Ask("DEL ENCODER_1.TCPDATAPORT=" & port, "FAILED"))
        End Using
    End Sub

    ' Job 3: a data channel forwards what its receiver gets to its senders, while enabled.
    <Fact>
    Public Sub DataChannelForwardsItsReceiverToItsSenders()
        ' The TCP destination listens on a system-chosen port and is started before the channel so
        ' its sender can connect.
        Dim tcpTarget As New TcpListener(IPAddress.Loopback, 0)
        tcpTarget.Start()
        Using rig As New ControlRig(), c As New LineClient(rig.Port), udpTarget As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            ' Receive throws after 5 s instead of blocking the test for ever.
            udpTarget.Client.ReceiveTimeout = 5000
            ' The channel's receiver is TCP and listens on a free port.
            Dim channel As New dataChannel(dataType.tcp, FreePort(), rig.Unit, Nothing, 1)
            channel.connect()
            ' A UDP destination with nothing listening comes first; the others still get every message.
            channel.addSend(New udpDataClientSend With {.address = "127.0.0.1", .port = FreeUdpPort(), .enabled = True})
            channel.addSend(New udpDataClientSend With {.address = "127.0.0.1", .port = CType(udpTarget.Client.LocalEndPoint, IPEndPoint).Port, .enabled = True})
            Dim tcpSend As New tcpDataClientSend With {.address = "127.0.0.1", .port = CType(tcpTarget.LocalEndpoint, IPEndPoint).Port, .enabled = True}
            channel.addSend(tcpSend)
            ' Adding it to the unit's dataPortList makes it reachable as DATAPORT.1 through the
            ' control protocol below.
            rig.Unit.dataPortList.Add(channel)
            Try
                ' Both ends must be up before data flows: the receiver for the source to connect
                ' to, the TCP sender for the accept below.
                Assert.True(WaitFor(Function() CBool(channel.receiver.isConnected) AndAlso tcpSend.isConnected))
                ' AcceptTcpClient returns the connection the channel's TCP sender already made.
                Using source As New TcpClient(), forwarded = tcpTarget.AcceptTcpClient()
                    source.Connect(IPAddress.Loopback, channel.port)
                    ' 11 is the byte length of "NOW PLAYING".
                    source.GetStream().Write(Encoding.ASCII.GetBytes("NOW PLAYING"), 0, 11)
                    ' Receive fills this endpoint with the datagram's sender; only the payload is
                    ' checked.
                    Dim from As New IPEndPoint(IPAddress.Any, 0)
                    Assert.Equal("NOW PLAYING", Encoding.ASCII.GetString(udpTarget.Receive(from)))
                    ' got(10) holds 11 bytes, indices 0 to 10.
                    Dim got(10) As Byte
                    forwarded.ReceiveTimeout = 5000
                    Assert.Equal(11, forwarded.GetStream().Read(got, 0, 11))
                    Assert.Equal("NOW PLAYING", Encoding.ASCII.GetString(got))
                    ' The pause keeps "NEXT" from being read together with "NOW PLAYING", so it
                    ' reaches the UDP target as its own datagram.
                    Thread.Sleep(100)
                    source.GetStream().Write(Encoding.ASCII.GetBytes("NEXT"), 0, 4)
                    Assert.Equal("NEXT", Encoding.ASCII.GetString(udpTarget.Receive(from)))
                End Using
                c.Ask(TcpLogin, "LOGGED IN")
                ' No reply is awaited here; the following Ask reads whatever the SET answered
                ' along with the GET's reply.
                c.Send("SET ENCODER_1.DATAPORT.1.ENABLE=FALSE" & vbCrLf)
                Assert.Contains("ENABLE=FALSE", c.Ask("GET ENCODER_1.DATAPORT", "END"))
                Assert.False(channel.enabled)
            Finally
                ' The channel was added by hand, so the test closes it, its receiver and the TCP
                ' destination itself, even when an assertion failed.
                channel.close()
                channel.receiver.disconnect()
                tcpTarget.Stop()
            End Try
        End Using
    End Sub

    ' Clients of a data port that come and go at once, while they send, all leave its client list.
    <Fact>
    Public Sub DataPortClientsComingAndGoingAtOnceAllLeave()
        Using rig As New ControlRig(), c As New LineClient(rig.Port)
            c.Ask(TcpLogin, "LOGGED IN")
            Dim port = FreePort()
            c.Ask("ADD ENCODER_1.TCPDATAPORT=" & port, "ADDED")
            Dim listed = Function(ep As String)
                             ' The list is shared with the service's threads, so it is read under
                             ' the same lock they take; without it a change during Exists could
                             ' throw.
                             SyncLock tcpControlData.AllConnectedClientList
                                 Return tcpControlData.AllConnectedClientList.Exists(Function(x) x.whoConnected = ep)
                             End SyncLock
                         End Function
            ' 40 rounds of 50 clients make 2000 connections in all.
            For round = 1 To 40
                Dim clients = Enumerable.Range(0, 50).Select(Function(i) New TcpClient()).ToList()
                ' Connecting in parallel makes the server accept many clients at the same moment.
                Parallel.ForEach(clients, Sub(x) x.Connect(IPAddress.Loopback, port))
                Dim eps = clients.Select(Function(x) x.Client.LocalEndPoint.ToString()).ToList()
                ' Every client must be listed before they leave, or a missing entry afterwards
                ' would prove nothing.
                Assert.True(WaitFor(Function() eps.All(listed)))
                Parallel.ForEach(clients, Sub(x)
                                              ' The bytes 65 and 10 are "A" and a line feed, so
                                              ' each client sends a line right before it closes.
                                              x.GetStream().Write({65, 10}, 0, 2)
                                              x.Close()
                                          End Sub)
                ' The message names the round in which a client stayed listed.
                Assert.True(WaitFor(Function() Not eps.Any(listed), 3000), "round " & round)
            Next
        End Using
    End Sub

    ' Purging the control port's clients closes each, empties the client list and table, and names each.
    <Fact>
    Public Sub PurgeDropsEveryControlClient()
        Using rig As New ControlRig(), a As New TcpClient(), b As New TcpClient()
            a.Connect(IPAddress.Loopback, rig.Port)
            b.Connect(IPAddress.Loopback, rig.Port)
            Dim eps = {a.Client.LocalEndPoint.ToString(), b.Client.LocalEndPoint.ToString()}
            ' AllConnectedClients is keyed by each client's endpoint string, the LocalEndPoint on
            ' this side.
            Assert.True(WaitFor(Function() eps.All(Function(ep) tcpControl.AllConnectedClients.ContainsKey(ep))))
            Dim gone As New List(Of String)
            ' The handler records each endpoint the whodiscon event reports.
            Dim handler As tcpControl.whodisconEventHandler = Sub(who) gone.Add(who)
            AddHandler tcpControl.whodiscon, handler
            ' The purge runs on the first control server in the list; everything is asserted
            ' directly after it returns, with no waiting.
            tcpControl.AllConnectedClientList(0).purgeConnectedClients()
            ' The handler is removed straight away so it stays attached to the shared event for no
            ' other test.
            RemoveHandler tcpControl.whodiscon, handler
            Assert.Empty(tcpControl.AllConnectedClientList)
            Assert.False(eps.Any(Function(ep) tcpControl.AllConnectedClients.ContainsKey(ep)))
            Assert.True(eps.All(Function(ep) gone.Contains(ep)), String.Join(",", gone))
        End Using
    End Sub

    ' Job 4: malformed commands and unknown units get their ERROR replies and the connection stays
    ' usable; the server stops with the service.
    <Fact>
    Public Sub ErrorsLeaveTheConnectionUsable()
        ' The port is kept outside the Using block to check after the rig has stopped the service.
        Dim port As Integer
        Using rig As New ControlRig(), c As New LineClient(rig.Port)
            port = rig.Port
            ' Before login even a well-formed command is refused with NOT LOGGED IN.
            Assert.Equal("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf, c.Ask("ADD ENCODER_1.TCPDATAPORT=" & FreePort(), "ERROR"))
            ' A LOGIN without the global password logs no one in.
            For Each bad In {"LOGIN", "LOGIN user", "LOGIN admin wrong", "LOGIN admin TCP-PASS"}
                Assert.Equal("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf, c.Ask(bad, "ERROR"))
            Next
            Assert.Equal("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf, c.Ask("SET ENCODER_1.WAVEINDEVICE=Line 2", "ERROR"))
            Assert.Equal("USER LOGGED IN" & vbCrLf, c.Ask(TcpLogin, "LOGGED IN"))
            ' After login errors drop the NOT LOGGED IN part: unknown command, a GET without or
            ' with an unknown item, packager 99 that the unit lacks, unit 7 that does not exist,
            ' and a unit that is not a number.
            For Each bad In {"HELLO", "GET ENCODER_1", "GET ENCODER_1.NOTHING", "SET ENCODER_1.METADATA=KEY=TITLE VALUE=x PACKAGER=99",
                             "SET ENCODER_7.OPENDEVICES", "DEL ENCODER_7.TCPDATAPORT=5000", "UNSUB ENCODER_x.BUILD"}
                Assert.Equal("ERROR IN COMMAND" & vbCrLf, c.Ask(bad, "ERROR"))
            Next
            ' After all these errors the same connection still answers a normal command.
            Assert.Contains("ID=1 NAME=Studio", c.Ask("GET ENCODERS", "END"))
        End Using
        ' Disposing the rig stopped the service, and its control server no longer listens.
        Assert.False(Listens(port))
    End Sub
End Class
