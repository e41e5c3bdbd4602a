Option Compare Text
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Net.Sockets
Imports System.Net.Mail
Imports System.Net.Mime.MediaTypeNames
Imports log4net
Imports ccsAsio
Imports NAudio.Wave
Imports NAudio.CoreAudioApi
Imports NAudio.Utils
Imports NAudio.Dsp
Imports NAudio.Wave.SampleProviders
Imports System.Runtime.InteropServices
Imports Newtonsoft.Json.JsonConvert
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Quartz.Impl
Imports Quartz
Imports LuaEngine
Imports CleanStreamPrototypes
Imports System.Net.Sockets.TcpListener
Imports Icecast
Imports RTMP
Imports System.Data.SqlClient
Imports Treeks.Licensing


''' <summary>
''' Runs one text command session for each accepted TCP connection of the encoder service. The
''' constructor registers the connection in two shared registries. Start announces it through
''' WebsocketSend and begins an asynchronous read loop, in which ReceiveMessage splits each read
''' into CRLF lines for ProcessMessage. ProcessMessage dispatches on the first word: LOGIN checks
''' the licence password, SET, ADD, DEL, SUB and UNSUB need a prior login, and GET does not.
''' Handlers find the target EncoderUnit from the ENCODER_n prefix, read or change it, persist
''' changes with SaveSetting and answer through SendMessage. The shared broadcastmessage and the
''' purge and disconnect methods act on every registered session.
''' </summary>
Public Class tcpControl
    ''' <summary>
    ''' The accepted connection; its stream doubles as the lock object that keeps EndRead, BeginRead
    ''' and SendMessage writes on this connection from overlapping.
    ''' </summary>
    Dim _client As TcpClient
    ''' <summary>
    ''' Receive buffer sized in Start and reused by every BeginRead, so a read's bytes must be
    ''' decoded before the next read is issued.
    ''' </summary>
    Dim data() As Byte
    ''' <summary>
    ''' Shared map from remote endpoint text to session; Hashtable.Add throws on a duplicate key, so
    ''' a second session with the same endpoint text would fail in the constructor.
    ''' </summary>
    Public Shared AllConnectedClients As New Hashtable
    ''' <summary>
    ''' Shared list of live sessions, guarded by SyncLock on itself; broadcastmessage copies it
    ''' under that lock and writes outside it.
    ''' </summary>
    Public Shared AllConnectedClientList As New List(Of tcpControl)
    ''' <summary>
    ''' whocon and whodiscon are Shared, so a handler attached once sees connects and disconnects of
    ''' all sessions.
    ''' </summary>
    Public Shared Event whocon(ByVal whoConnected As String)
    Public Shared Event whodiscon(ByVal whoDisconnected As String)
    ''' <summary>
    ''' Carries JSON text for a websocket layer: the connection count from Start and ReceiveMessage,
    ''' and a refreshsettings notice after a successful SET.
    ''' </summary>
    Public Event WebsocketSend(ByVal str As String)
    Public messageReceived As String
    Public whoDisconnected As String
    Public whoConnected As String
    ''' <summary>
    ''' True only after a LOGIN whose password matches; each LOGIN line resets it first, so a failed
    ''' LOGIN also logs the session out.
    ''' </summary>
    Public whologgedin As Boolean
    Public whologgedin_dst As Boolean
    Public whologgedin_src As Boolean

    ''' <summary>
    ''' Set once any non-empty line arrives; nothing in this class sets it back to False.
    ''' </summary>
    Public is_crlf As Boolean

    ' Subscriptions sorted by encoder Unit
    Private _subtoBuild As Boolean = False
    ''' <summary>
    ''' These Boolean properties are looked up by name through reflection in broadcastmessage, so
    ''' renaming one breaks any broadcast that passes its name as the subclass argument.
    ''' </summary>
    Public Property subtoBuild() As Boolean
        Get
            Return _subtoBuild
        End Get
        Set(ByVal value As Boolean)
            _subtoBuild = value
        End Set
    End Property
    Private _subtoExit As Boolean = False
    Public Property subtoExit() As Boolean
        Get
            Return _subtoExit
        End Get
        Set(ByVal value As Boolean)
            _subtoExit = value
        End Set
    End Property
    Private _subtoDelayTime As Boolean = False
    Public Property subtoDelayTime() As Boolean
        Get
            Return _subtoDelayTime
        End Get
        Set(ByVal value As Boolean)
            _subtoDelayTime = value
        End Set
    End Property

    ''' <summary>
    ''' Per-session unit ids that broadcastmessage checks after the matching Boolean property is
    ''' True; process_unsub_messages removes ids from them.
    ''' </summary>
    Public subtoDelayTimeList As New List(Of Integer)
    Public subtoBuildList As New List(Of Integer)
    Public subtoExitList As New List(Of Integer)

    ''' <summary>
    ''' The units this session may address; GetEncoderUnit searches this list by playerid.
    ''' </summary>
    Public EncoderUnits As List(Of EncoderUnit)
    Private _clientIP As String
    Public id As String = Guid.NewGuid().ToString
    Public port As Integer
    ''' <summary>
    ''' Nothing until assigned from outside; while it is Nothing every LOGIN is refused.
    ''' </summary>
    Public EPLicence As Licence
    Public datalogger As ILog
    Public log As ILog
    Dim engine As Engine
    ''' <summary>
    ''' Registers the session before Start runs, so the count Start reports already includes it. The
    ''' remote endpoint text captured here keys both registries and is the name passed to whocon and
    ''' whodiscon.
    ''' </summary>
    Public Sub New(ByVal client As TcpClient,
                   ByVal units As List(Of EncoderUnit),
                   ByVal port As Integer,
                   ByVal log As ILog,
                   ByVal engine As Engine)
        Me.port = port
        Me.EncoderUnits = units
        Me.log = log
        Me._client = client
        Me.engine = engine
        Me._clientIP = client.Client.RemoteEndPoint.ToString
        ' Both registries change under the list's lock so they stay in step with ReceiveMessage
        ' and the purge and disconnect methods.
        SyncLock AllConnectedClientList
            AllConnectedClients.Add(Me._clientIP, Me)
            AllConnectedClientList.Add(Me)
        End SyncLock
        Me.whoConnected = Me._clientIP
        Me.whologgedin = False
    End Sub

    Public Event raiseWebRefresh()

    ''' <summary>
    ''' Call once after construction: it announces the connection and issues the first BeginRead,
    ''' after which ReceiveMessage keeps the read loop going.
    ''' </summary>
    Public Sub Start()
        RaiseEvent whocon(Me.whoConnected)
        Dim websocketstring As New JArray
        ' The csControl value is JSON held as a string rather than a nested object, so a receiver
        ' must parse it a second time; with two sessions registered it carries connectedclients 2.
        websocketstring.Add(New JObject(
                         New JProperty("csControl", "{""port"":" & port.ToString & ", ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":" & AllConnectedClientList.Count & "}")))
        RaiseEvent WebsocketSend(websocketstring.ToString)

        ' ReDim takes an upper bound, hence the minus one: a ReceiveBufferSize of 8192 gives
        ' indices 0 to 8191, exactly the count BeginRead is allowed to fill.
        ReDim data(_client.ReceiveBufferSize - 1)
        _client.GetStream.BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
    End Sub
    ''' <summary>
    ''' Callback for each BeginRead. It ends the read and treats zero bytes or a reset as a
    ''' disconnect. Otherwise it decodes the data, dispatches every line and issues the next read.
    ''' An exception reaching the outer Catch ends the loop silently, because no further read is
    ''' started.
    ''' </summary>
    Public Sub ReceiveMessage(ByVal ar As IAsyncResult)
        Try
            If _client.Connected = True Then

                Dim rx As Integer
                ' EndRead takes the stream lock shared with SendMessage so ending a read does not
                ' overlap a reply being written from another thread.
                SyncLock _client.GetStream()
                    Try
                        rx = _client.GetStream.EndRead(ar)
                    Catch ex As IOException
                        rx = 0 ' the peer reset the connection: a disconnect
                    End Try
                End SyncLock
                ' Zero bytes means the peer closed the stream. The session unregisters itself,
                ' raises whodiscon, sends the updated count and returns without issuing another
                ' read.
                If rx < 1 Then
                    _client.Close()
                    Me.whoDisconnected = Me._clientIP
                    'remove client from list
                    SyncLock AllConnectedClientList
                        AllConnectedClients.Remove(Me._clientIP)
                        ' Exit For is required: RemoveAt shortens the list while the loop bound
                        ' stays fixed, so continuing could index past the end.
                        For i = 0 To AllConnectedClientList.Count - 1
                            If AllConnectedClientList(i)._clientIP = Me._clientIP Then
                                AllConnectedClientList.RemoveAt(i)
                                Exit For
                            End If
                        Next
                    End SyncLock

                    ' whoDisconnected keeps the endpoint text for the event after this field is
                    ' cleared.
                    Me._clientIP = Nothing
                    RaiseEvent whodiscon(Me.whoDisconnected)
                    Dim websocketstring As New JArray
                    ' Built after removal, so the count no longer includes this session.
                    websocketstring.Add(New JObject(
                     New JProperty("csControl", "{""port"":" & port.ToString & ", ""guid"":""4a4afd61-c991-4beb-a18c-c6fdec3117f0"",""connectedclients"":" & AllConnectedClientList.Count & "}")))
                    RaiseEvent WebsocketSend(websocketstring.ToString)

                    Exit Sub
                End If
                ' Each read is decoded on its own and no partial line is carried into the next
                ' read, so a command is parsed whole only when it arrives within one read.
                log.Info("[TCP CONTROL RX]:" & System.Text.Encoding.UTF8.GetString(data, 0, rx))
                'process the sentences
                Dim receivedText As String = System.Text.Encoding.UTF8.GetString(data, 0, rx)
                ' Splitting on the CRLF pair leaves lone CR or LF characters inside pieces; they
                ' are removed below, so "GET ENCODERS" plus a bare LF still becomes "GET
                ' ENCODERS". A trailing CRLF leaves an empty last piece, which ProcessMessage
                ' ignores because its first word is empty.
                Dim lines As String() = Split(receivedText, vbCrLf)
                For Each line As String In lines
                    line = line.Replace(vbCr, "") 'strip carrage returns would have preferred to use the vb method but doesnt seem to end line \r\n
                    line = line.Replace(vbLf, "") 'strip line feeds would have preferred to use the vb method but doesnt seem to end line \r\n
                    If line <> "" Then
                        Me.is_crlf = True
                    End If
                    Dim localIP As IPAddress
                    ' A failure for one line, including resolving the local address, is swallowed
                    ' so the remaining lines of the same read are still processed.
                    Try
                        localIP = IPAddress.Parse(CType(Me._client.Client.LocalEndPoint, IPEndPoint).Address.ToString)
                        ProcessMessage(line, Me._clientIP, localIP.ToString)
                    Catch ex As Exception

                    End Try


                Next

                ' The next read is issued only while still connected; without it the session would
                ' stop receiving commands.
                SyncLock _client.GetStream()
                    If _client.Connected = True Then
                        _client.GetStream.BeginRead(data, 0, _client.ReceiveBufferSize, AddressOf ReceiveMessage, Nothing)
                    End If
                End SyncLock
            End If

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Replies are encoded as ASCII, so characters outside it go out as question marks. The write
    ''' happens under the same stream lock as EndRead and is skipped once the socket reports it is
    ''' disconnected. Errors are swallowed, so callers get no sign that a reply was lost.
    ''' </summary>
    Public Sub SendMessage(ByVal message As String)
        Try
            SyncLock _client.GetStream
                Dim _stream = _client.GetStream
                Dim _data = Encoding.ASCII.GetBytes(message)
                If _client.Connected = True Then
                    log.Info("[TCP CONTROL TX] - " & _client.Client.RemoteEndPoint.ToString & " - " & System.Text.Encoding.UTF8.GetString(_data, 0, _data.Length))
                    _stream.Write(_data, 0, _data.Length)
                    _stream.Flush()
                End If
            End SyncLock

        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Closes every registered session and raises whodiscon once per session, then empties the
    ''' list. A failure on one session is swallowed, so the rest are still closed and the list is
    ''' still cleared.
    ''' </summary>
    Public Sub purgeConnectedClients()
        SyncLock AllConnectedClientList
            For i = 0 To AllConnectedClientList.Count - 1
                Dim myClient = AllConnectedClientList(i)
                Try
                    myClient._client.Close()
                    AllConnectedClients.Remove(myClient._clientIP)
                    Me.whoDisconnected = myClient._clientIP
                    RaiseEvent whodiscon(Me.whoDisconnected)
                Catch ex As Exception

                End Try
            Next
            AllConnectedClientList.Clear()
        End SyncLock
    End Sub
    ''' <summary>
    ''' ip and port are joined as "ip:port" and compared with each session's connect-time endpoint
    ''' text, so together they must equal RemoteEndPoint.ToString exactly; only the first match is
    ''' closed.
    ''' </summary>
    Public Sub disconnectConnectedClient(ByVal ip As String, ByVal port As String)
        SyncLock AllConnectedClientList
            For i = 0 To AllConnectedClientList.Count - 1
                Dim myClient = AllConnectedClientList(i)
                If myClient.whoConnected = ip & ":" & port Then
                    myClient._client.Close()
                    AllConnectedClients.Remove(ip & ":" & port)

                    'remove client from list

                    AllConnectedClientList.RemoveAt(i)


                    Me.whoDisconnected = ip & ":" & port
                    RaiseEvent whodiscon(Me.whoDisconnected)
                    ' Leaving right after RemoveAt keeps the fixed loop bound from indexing past
                    ' the shortened list.
                    Exit For
                End If
            Next
        End SyncLock

    End Sub
    ''' <summary>
    ''' With an empty subclass, or one that names no property of tcpControl, every connected session
    ''' receives msg. Otherwise subclass names a Boolean property such as "subtoBuild". Only
    ''' sessions where that property is True and whose matching id list holds the unit id taken from
    ''' msg get the message.
    ''' </summary>
    Public Shared Sub broadcastmessage(ByVal msg As String, Optional ByVal subclass As String = "")
        Dim clients As tcpControl()
        SyncLock AllConnectedClientList
            ' The snapshot lets the writes below run without holding the list lock, so a slow
            ' socket does not block sessions that are connecting or disconnecting.
            clients = AllConnectedClientList.ToArray()
        End SyncLock
        For i = 0 To clients.Length - 1
            Try
                Dim myClient = clients(i)
                'string from broadast for subscriptions
                'SUB ENCODER_1.BUILD=TRUE
                'SUB ENCODER_1.EXIT=TRUE
                'SUB ENCODER_1.DELAYTIME=TRUE
                'SUB SYSTEM.GUID=ABCDEFG
                If subclass <> "" And Not myClient.GetType().GetProperty([subclass]) Is Nothing Then
                    If myClient.GetType().GetProperty([subclass]).GetValue(myClient) Then
                        Dim myClientClient As TcpClient
                        myClientClient = myClient._client
                        Dim subscribedUnits As Object = Nothing
                        ' The unit id is the first character after "SUB ENCODER_": "SUB
                        ' ENCODER_1.BUILD=TRUE" gives "1", and "SUB ENCODER_12.EXIT=TRUE" also
                        ' gives "1".
                        Dim myid As String = msg.Replace("SUB ENCODER_", "")
                        myid = Left(myid, 1)
                        ' Maps the property name to its id list; a property name without a case
                        ' here leaves subscribedUnits as Nothing, and nothing is sent.
                        Select Case [subclass]
                            Case "subtoDelayTime"
                                subscribedUnits = myClient.subtoDelayTimeList
                            Case "subtoBuild"
                                subscribedUnits = myClient.subtoBuildList
                            Case "subtoExit"
                                subscribedUnits = myClient.subtoExitList
                        End Select
                        If Not subscribedUnits Is Nothing Then


                            If subscribedUnits.contains(myid) Then
                                Dim stream = myClientClient.GetStream
                                Dim data = Encoding.ASCII.GetBytes(msg)
                                myClient.log.Info("[TCP CONTROL TX] - " & myClient._client.Client.RemoteEndPoint.ToString & " - " & System.Text.Encoding.UTF8.GetString(data, 0, data.Length))
                                stream.Write(data, 0, data.Length)
                                stream.Flush()
                            End If
                        End If
                    End If
                Else
                    Dim myClientClient As TcpClient
                    myClientClient = myClient._client
                    ' The plain broadcast skips sessions whose socket reports not connected; a
                    ' failure on one session is caught so the others still receive the message.
                    If myClientClient.Connected = True Then
                        Dim stream = myClientClient.GetStream
                        Dim data = Encoding.ASCII.GetBytes(msg)
                        stream.Write(data, 0, data.Length)
                        stream.Flush()
                    End If
                End If
            Catch ex As Exception

            End Try
        Next


    End Sub
    ''' <summary>
    ''' Handles one command line. The first space-separated word picks the verb, and each known verb
    ''' exits here after replying or delegating. Any other non-empty verb gets ERROR IN COMMAND, and
    ''' a line whose first word is empty gets no reply. Under Option Compare Text the verb
    ''' comparisons ignore case.
    ''' </summary>
    Public Sub ProcessMessage(ByVal str As String, ByVal theIP As String, ByVal ip As String)
        Try
            Dim strArray As String() = Split(str, " ")
            ' messageLock is Shared, so lines from all sessions are handled one at a time and
            ' handlers that change shared units and packagers never run concurrently from this
            ' class.
            SyncLock messageLock
                If strArray(0) <> "" Then
                    If strArray(0) = "LOGIN" Then
                        ' LOGIN admin <password>: the built-in administrator with the global password
                        ' of Settings.xml, as on the web.
                        Me.whologgedin = False
                        If strArray.Count > 2 Then
                            ' Mid from position 13 skips "LOGIN admin " (12 characters), so the
                            ' password is the rest of the line and may contain spaces: "LOGIN
                            ' admin my pass" compares "my pass". String.Equals is ordinal, so the
                            ' password is case-sensitive even though the verb is not.
                            If strArray(1) = "admin" AndAlso EPLicence IsNot Nothing AndAlso EPLicence.loginpassword <> "" AndAlso String.Equals(Mid(str, 13), EPLicence.loginpassword) Then
                                Me.whologgedin = True
                            End If
                        End If
                        ' LOGIN always answers, whereas a successful SET, SUB or UNSUB relies on
                        ' its handler to reply, if at all.
                        Me.SendMessage(If(Me.whologgedin, "USER LOGGED IN", "ERROR IN COMMAND - NOT LOGGED IN") & vbCrLf)

                        Exit Sub
                    End If
                    If strArray(0) = "SET" Then
                        If Me.whologgedin Then
                            ' A successful SET sends no text reply; only a False result produces
                            ' ERROR IN COMMAND.
                            If Not process_set_messages(str) Then
                                Me.SendMessage("ERROR IN COMMAND" & vbCrLf)

                            End If

                        Else
                            Me.SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                        End If

                        Exit Sub
                    End If
                    If strArray(0) = "ADD" Then
                        If Me.whologgedin Then
                            If Not process_add_messages(str) Then
                                Me.SendMessage("ERROR IN COMMAND" & vbCrLf)

                            End If
                        Else
                            Me.SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                        End If

                        Exit Sub
                    End If
                    If strArray(0) = "DEL" Then
                        If Me.whologgedin Then
                            If Not process_del_messages(str) Then
                                Me.SendMessage("ERROR IN COMMAND" & vbCrLf)

                            End If
                        Else
                            Me.SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                        End If

                        Exit Sub
                    End If
                    ' GET needs no login. "GET ENCODERS" must match the whole line, ignoring case;
                    ' anything else is read as a per-unit query.
                    If strArray(0) = "GET" Then
                        If str = "GET ENCODERS" Then
                            Me.SendEncoderUnits()
                            Exit Sub
                        End If
                        If Not process_get_messages(str) Then
                            Me.SendMessage("ERROR IN COMMAND" & vbCrLf)
                        End If

                        Exit Sub
                    End If
                    If strArray(0) = "SUB" Then
                        If Me.whologgedin Then
                            If Not process_sub_messages(str) Then
                                Me.SendMessage("ERROR IN COMMAND" & vbCrLf)

                            End If
                        Else
                            Me.SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                        End If

                        Exit Sub
                    End If
                    If strArray(0) = "UNSUB" Then
                        If Me.whologgedin Then
                            If Not process_unsub_messages(str) Then
                                Me.SendMessage("ERROR IN COMMAND" & vbCrLf)

                            End If
                        Else
                            Me.SendMessage("ERROR IN COMMAND - NOT LOGGED IN" & vbCrLf)
                        End If

                        Exit Sub
                    End If
                    Me.SendMessage("ERROR IN COMMAND" & vbCrLf)
                End If
            End SyncLock

        Catch ex As Exception
            ' Any exception while parsing, such as a missing dot in the unit prefix or a
            ' non-numeric id, becomes a single ERROR IN COMMAND.
            Me.SendMessage("ERROR IN COMMAND" & vbCrLf)
        End Try
    End Sub
    ''' <summary>
    ''' Closes this connection and drops only its hashtable entry; it neither raises whodiscon nor
    ''' removes the session from AllConnectedClientList.
    ''' </summary>
    Public Sub stop_server()
        Me._client.Close()
        AllConnectedClients.Remove(Me._clientIP)
    End Sub

    ''' <summary>
    ''' Lock object for ProcessMessage, shared by all sessions.
    ''' </summary>
    Public Shared messageLock As String = ""
    ''' <summary>
    ''' Takes the text between "ENCODER_" and the first dot in the line and returns the unit whose
    ''' playerid equals it, or Nothing.
    ''' </summary>
    Private Function GetEncoderUnit(str As String) As EncoderUnit
        Dim theUnit As EncoderUnit
        ' Example: in "SET ENCODER_3.WAVEINDEVICE=1", "ENCODER_" is at index 4, so Mid starts at
        ' position 13 (the "3") with length 13 - 12 = 1, and "ENCODER_12.X" gives "12". With no
        ' dot the length is negative and Mid throws before the Try; ProcessMessage turns that into
        ' ERROR IN COMMAND.
        Dim pnumber = Mid(str, str.IndexOf("ENCODER_") + 9, str.IndexOf(".") - (str.IndexOf("ENCODER_") + 8))
        Try
            theUnit = Me.EncoderUnits.Find(Function(x) x.playerid = pnumber)
            If Not theUnit Is Nothing Then
                Return theUnit
            End If
        Catch ex As Exception

        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Example: "DEL ENCODER_2.TCPDATAPORT=5001,5002" is stripped to "TCPDATAPORT=5001,5002", and
    ''' the code is the part before "=". Each comma-separated value that Helpers.GetSetState returns
    ''' for that key is tried and answered with DELETED or DEL FAILED.
    ''' </summary>
    Private Function process_del_messages(ByVal str As String) As Boolean

        Dim OKtoPerform As Boolean = False

        Dim theUnit As EncoderUnit = GetEncoderUnit(str)
        If theUnit Is Nothing Then Return False
        ' String.Replace matches case exactly, so the prefix is removed only when it appears in
        ' the line exactly as built here.
        Dim ctlstr = str.Replace("DEL ENCODER_" & theUnit.playerid & ".", "").Trim
        Dim code As String
        If ctlstr.Contains("=") Then
            code = Left(ctlstr, ctlstr.IndexOf("=")).Trim
        Else
            code = ctlstr
        End If
        Select Case code
            Case "TCPCONTROLPORT"
                Dim myCommands = Split(Helpers.GetSetState(ctlstr, "TCPCONTROLPORT"), ",")
                For i = 0 To myCommands.Count - 1
                    If theUnit.DeleteTcpControlPort(myCommands(i).Trim) = True Then
                        Me.SendMessage("STATUS TCPCONTROLPORT " & myCommands(i) & " DELETED" & vbCrLf)
                    Else
                        Me.SendMessage("STATUS TCPCONTROLPORT " & myCommands(i) & " DEL FAILED" & vbCrLf)
                    End If
                Next
                ' The command counts as performed even if every port failed, so settings are saved
                ' and the caller sends no extra error.
                OKtoPerform = True
            Case "TCPDATAPORT"
                Dim myCommands = Split(Helpers.GetSetState(ctlstr, "TCPDATAPORT"), ",")
                For i = 0 To myCommands.Count - 1
                    If theUnit.DeleteTcpDataPort(myCommands(i).Trim) = True Then

                        Me.SendMessage("STATUS TCPDATAPORT " & myCommands(i) & " DELETED" & vbCrLf)
                    Else
                        Me.SendMessage("STATUS TCPDATAPORT " & myCommands(i) & " DEL FAILED" & vbCrLf)
                    End If
                Next
                OKtoPerform = True
            ' UDPDATAPORT and any other code leave OKtoPerform False, so nothing is saved and the
            ' caller replies ERROR IN COMMAND.
            Case "UDPDATAPORT"

        End Select
        If OKtoPerform = True Then
            theUnit.SaveSetting()
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' Parses like process_del_messages, but only TCPDATAPORT is handled. Each value is passed to
    ''' AddTcpDataPort with Nothing as the second argument and answered with ADDED or FAILED.
    ''' </summary>
    Private Function process_add_messages(ByVal str As String) As Boolean

        Dim OKtoPerform As Boolean = False
        Dim theUnit As EncoderUnit = GetEncoderUnit(str)
        If theUnit Is Nothing Then Return False ' do nothing in case encoderunit not exist
        Dim ctlstr = str.Replace("ADD ENCODER_" & theUnit.playerid & ".", "").Trim
        Dim code As String
        If ctlstr.Contains("=") Then
            code = Left(ctlstr, ctlstr.IndexOf("=")).Trim
        Else
            code = ctlstr
        End If
        Select Case code

            Case "TCPDATAPORT"

                Dim myCommands = Split(Helpers.GetSetState(ctlstr, "TCPDATAPORT"), ",")
                For i = 0 To myCommands.Count - 1
                    If theUnit.AddTcpDataPort(myCommands(i).Trim, Nothing) Then
                        Me.SendMessage("STATUS TCPDATAPORT " & myCommands(i) & " ADDED" & vbCrLf)
                    Else
                        Me.SendMessage("STATUS TCPDATAPORT " & myCommands(i) & " FAILED" & vbCrLf)
                    End If
                Next
                OKtoPerform = True

            Case "UDPDATAPORT"

        End Select
        If OKtoPerform = True Then
            theUnit.SaveSetting()
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' The text after "SET ENCODER_n." is split on commas and each item is handled in turn, so "SET
    ''' ENCODER_1.WAVEINDEVICE=2,WAVEOUTDEVICE=3" sets both devices. If the flag is set after the
    ''' last item, the unit is saved and a refreshsettings message goes to the websocket.
    ''' </summary>
    Private Function process_set_messages(ByVal str As String) As Boolean


        Dim OKtoPerform As Boolean = False
        Dim theUnit As EncoderUnit = GetEncoderUnit(str)
        If theUnit Is Nothing Then Return False
        Dim ctlstr = str.Replace("SET ENCODER_" & theUnit.playerid & ".", "").Trim
        Dim myCommands = Split(ctlstr, ",")
        Dim cmd(myCommands.Count) As String

        For i = 0 To myCommands.Count - 1
            Dim theCode As String
            ' The code is the trimmed text before "=". Items without "=" are not trimmed, so
            ' "WAVEINDEVICE=2, OPENDEVICES" yields " OPENDEVICES", which matches no case.
            If myCommands(i).Contains("=") Then

                theCode = Left(myCommands(i), myCommands(i).IndexOf("=")).Trim
            Else
                theCode = myCommands(i)
            End If
            Select Case theCode
                Case "OPENDEVICES"

                    theUnit.OpenAudioDevicesFromHttp()
                    OKtoPerform = True

                Case "WAVEINDEVICE"

                    theUnit.WaveInDevice = Helpers.GetSetState(myCommands(i), "WAVEINDEVICE")
                    OKtoPerform = True

                Case "WAVEOUTDEVICE"
                    theUnit.WaveOutDevice = Helpers.GetSetState(myCommands(i), "WAVEOUTDEVICE")
                    OKtoPerform = True

                Case "METADATA"
                    ' Process METADATA
                    ' SET ENCODER_3.METADATA=KEY=VALUE=Some random Text PACKAGER=5
                    ' SET ENCODER_3.METADATA=KEY=VALUE=someother Text PACKAGER=2

                    Dim metadataKey As String = ""
                    Dim metadataValue As String = ""
                    Dim packagerId As String = ""
                    ' METADATA works on the whole remaining text, not just this item, so it
                    ' expects to be the only command on the line.
                    ctlstr = ctlstr.Replace("METADATA=", "")

                    ' Split the command by spaces and process individual key-value pairs
                    Dim parts As String() = ctlstr.Split({" "c}, StringSplitOptions.RemoveEmptyEntries)

                    ' Example: "KEY=title VALUE=Some text PACKAGER=5" gives key "title", value
                    ' "Some text" and packager "5"; words after VALUE= are appended until
                    ' PACKAGER= appears. A word that arrives before any VALUE= is dropped, so
                    ' "KEY=VALUE=Some random Text" makes the key "VALUE=Some" and leaves the value
                    ' empty.
                    For Each part As String In parts
                        If part.StartsWith("KEY=") Then
                            metadataKey = part.Substring(4)
                        ElseIf part.StartsWith("VALUE=") Then
                            metadataValue = part.Substring(6)
                        ElseIf part.StartsWith("PACKAGER=") Then
                            packagerId = part.Substring(9)
                        ElseIf metadataValue <> "" AndAlso packagerId = "" Then
                            metadataValue &= " " & part
                        End If
                    Next

                    ' Apply the key-value pair to the packager
                    Dim thePackager As IPackager = engine.GetPackagers.Find(Function(x) x.Id = CInt(packagerId))
                    If Not thePackager Is Nothing AndAlso Not String.IsNullOrEmpty(metadataKey) AndAlso Not String.IsNullOrEmpty(metadataValue) Then
                        thePackager.SetMetadata(metadataKey, metadataValue)
                        OKtoPerform = True
                    Else
                        ' A failed METADATA clears the flag, so successes earlier on the same line
                        ' are not saved.
                        OKtoPerform = False
                    End If

                Case "UDPDATAPORT"

                Case Else
                    ' Items look like "DATAPORT.<channel>.TX.<sender>.ENABLE=<value>" or
                    ' "DATAPORT.<channel>.ENABLE=<value>"; splitting on dots puts the channel
                    ' control id at index 1 and the sender id at index 3.
                    If myCommands(i).Contains("DATAPORT.") Then ' currently supports TX only
                        If myCommands(i).Contains(".TX.") Then

                            Dim thecommands = myCommands(i).Split(".")
                            Dim myenable As String = Helpers.GetSetState(myCommands(i), "ENABLE")
                            Dim theDataChannel As dataChannel = theUnit.dataPortList.Find(Function(x) x.controlid = CInt(thecommands(1)))
                            If Not theDataChannel Is Nothing Then
                                ' A value containing "&" makes the change exclusive. TRUE enables
                                ' the named sender and disables every other sender on the channel,
                                ' and FALSE does the reverse. Otherwise only matching senders get
                                ' the value, converted from text to Boolean.
                                If myenable.Contains("&") Then
                                    For k = 0 To theDataChannel.senders.Count - 1
                                        If myenable.Contains("TRUE") Then
                                            If theDataChannel.senders(k).ctlid = CInt(thecommands(3)) Then
                                                theDataChannel.senders(k).enabled = True
                                            Else
                                                theDataChannel.senders(k).enabled = False
                                            End If
                                            OKtoPerform = True
                                        ElseIf myenable.Contains("FALSE") Then
                                            If theDataChannel.senders(k).ctlid = CInt(thecommands(3)) Then
                                                theDataChannel.senders(k).enabled = False
                                            Else
                                                theDataChannel.senders(k).enabled = True
                                            End If
                                            OKtoPerform = True
                                        End If
                                    Next

                                Else
                                    ' FindAll returns an empty list rather than Nothing, so the
                                    ' flag is set even when no sender id matches.
                                    Dim mysender As List(Of dChannelSend) = theDataChannel.senders.FindAll(Function(x) x.ctlid = CInt(thecommands(3)))
                                    If Not mysender Is Nothing Then
                                        mysender.ForEach(Sub(x) x.enabled = myenable)
                                        OKtoPerform = True
                                    End If
                                End If
                            End If
                        Else
                            Dim thecommands = myCommands(i).Split(".")
                            Dim myenable As String = Helpers.GetSetState(myCommands(i), "ENABLE")
                            ' The same rule applies to whole channels: with "&" the named channel
                            ' is set and every other channel of the unit gets the opposite;
                            ' otherwise only channels with that control id are set.
                            If myenable.Contains("&") Then
                                For k = 0 To theUnit.dataPortList.Count - 1

                                    If myenable.Contains("TRUE") Then
                                        If theUnit.dataPortList(k).controlid = Int(thecommands(1)) Then
                                            theUnit.dataPortList(k).enabled = True
                                        Else
                                            theUnit.dataPortList(k).enabled = False
                                        End If
                                        OKtoPerform = True
                                    ElseIf myenable.Contains("FALSE") Then
                                        If theUnit.dataPortList(k).controlid = Int(thecommands(1)) Then
                                            theUnit.dataPortList(k).enabled = False
                                        Else
                                            theUnit.dataPortList(k).enabled = True
                                        End If
                                        OKtoPerform = True
                                    End If
                                Next
                            Else
                                Dim mydataport As List(Of dataChannel) = theUnit.dataPortList.FindAll(Function(x) x.controlid = CInt(thecommands(1)))
                                If Not mydataport Is Nothing Then
                                    mydataport.ForEach(Sub(x) x.enabled = myenable)
                                    OKtoPerform = True
                                End If
                            End If

                        End If
                    End If

            End Select
        Next
        ' Saving once after all items means a line with several commands writes the settings a
        ' single time.
        If OKtoPerform = True Then
            theUnit.SaveSetting()
            Dim webSocketUpdate As JArray
            webSocketUpdate = New JArray
            webSocketUpdate.Add(New JObject(
             New JProperty("refreshsettings", "{""status"":""refreshsettings""}")))
            RaiseEvent WebsocketSend(webSocketUpdate.ToString)
            Return (True)
        End If
        Return False
    End Function
    ''' <summary>
    ''' Example for two units: "STATUS GET ENCODERS", "BEGIN", "ID=1 NAME=...", "ID=2 NAME=...",
    ''' "END", each ended by CRLF; the leading space in str supplies the gap after STATUS.
    ''' </summary>
    Private Sub SendEncoderUnits()
        Dim str As String = " GET ENCODERS" & vbCrLf & "BEGIN" & vbCrLf
        For i = 0 To EncoderUnits.Count - 1
            str &= "ID=" & EncoderUnits(i).playerid & " NAME=" & EncoderUnits(i).EncoderUnitName & vbCrLf
        Next
        str &= "END"
        Me.SendMessage("STATUS" & str & vbCrLf)
    End Sub
    ''' <summary>
    ''' Each comma-separated item after "GET ENCODER_n." builds a BEGIN/END block, and unknown items
    ''' add nothing. The blocks are upper-cased and joined with commas into one "STATUS ENCODER_n."
    ''' reply. Returns True if any item was recognised; otherwise the caller sends ERROR IN COMMAND.
    ''' </summary>
    Private Function process_get_messages(ByVal str As String) As Boolean
        Dim OKtoPerform As Boolean = False
        Dim theUnit As EncoderUnit = GetEncoderUnit(str)
        If theUnit Is Nothing Then Return False
        Dim ctlstr = str.Replace("GET ENCODER" & "_" & theUnit.playerid & ".", "").Trim
        Dim myCommands = Split(ctlstr, ",")
        Dim cmd(Split(ctlstr, ",").Count) As String

        For i = 0 To Split(ctlstr, ",").Count - 1
            Dim thisCommand = myCommands(i).Trim

            Select Case thisCommand
                Case Is = "WAVEINDEVICE"
                    Dim mydevices_str As String = vbCrLf & "BEGIN" & vbCrLf
                    Dim mydevices = theUnit.GetWaveInDevices
                    For x = 0 To mydevices.Count - 1
                        If Not mydevices Is Nothing Then
                            ' ID is the position in the returned device list, not an id read from
                            ' the device.
                            mydevices_str &= "ID=" & x.ToString & " NAME=" & mydevices(x).FriendlyName & vbCrLf
                        End If
                    Next

                    mydevices_str &= "END"
                    cmd(i) = mydevices_str
                    OKtoPerform = True

                Case Is = "WAVEOUTDEVICE"
                    Dim mydevices_str As String = vbCrLf & "BEGIN" & vbCrLf
                    ' A Nothing list is replaced by an empty one, giving BEGIN then END with no
                    ' devices; WAVEINDEVICE has no such substitute, so Count throws there and the
                    ' caller answers ERROR IN COMMAND.
                    Dim mydevices = If(theUnit.GetWaveOutDevices, New List(Of WaveOutOptions))
                    For x = 0 To mydevices.Count - 1
                        If Not mydevices Is Nothing Then
                            mydevices_str &= "ID=" & x.ToString & " NAME=" & mydevices(x).FriendlyName & vbCrLf
                        End If
                    Next

                    mydevices_str &= "END"
                    cmd(i) = mydevices_str
                    OKtoPerform = True
                Case Is = "TCPCONTROLPORT"
                    Dim mydataports_str As String = vbCrLf & "BEGIN" & vbCrLf
                    Dim theDataPorts = theUnit.GetTcpControlPorts
                    For x = 0 To theDataPorts.Count - 1
                        If Not theDataPorts Is Nothing Then
                            mydataports_str &= "PORT=" & theDataPorts(x).port.ToString & vbCrLf
                        End If
                    Next
                    mydataports_str &= "END"
                    cmd(i) = mydataports_str
                    OKtoPerform = True

                Case Is = "PACKAGERS"
                    Dim mypacks_str As String = "PACKAGERS" & vbCrLf & "BEGIN" & vbCrLf
                    For x = 0 To theUnit.RTMPPackageManagers.Count - 1
                        ' RTMP packagers are listed before Icecast ones; CODECPROFILE is the enum
                        ' member name of the packager's profile.
                        mypacks_str &= "ID=" & theUnit.RTMPPackageManagers(x).rtmpPackager.Id & " NAME=" & theUnit.RTMPPackageManagers(x).rtmpPackager.Name & " CODECPROFILE=" & [Enum].GetName(GetType(CodecProfile), theUnit.RTMPPackageManagers(x).rtmpPackager.Profile) & " BITRATE=" & theUnit.RTMPPackageManagers(x).rtmpPackager.Bitrate & vbCrLf
                    Next

                    For x = 0 To theUnit.IcecastPackageManagers.Count - 1
                        mypacks_str &= "ID=" & theUnit.IcecastPackageManagers(x).icecastPackager.Id & " NAME=" & theUnit.IcecastPackageManagers(x).icecastPackager.Name & " CODECPROFILE=" & [Enum].GetName(GetType(CodecProfile), theUnit.IcecastPackageManagers(x).icecastPackager.Profile) & " BITRATE=" & theUnit.IcecastPackageManagers(x).icecastPackager.Bitrate & vbCrLf
                    Next

                    mypacks_str &= "END"
                    cmd(i) = mypacks_str
                    OKtoPerform = True

                Case Is = "TCPDATAPORT"
                    Dim mydataports_str As String = vbCrLf & "BEGIN" & vbCrLf
                    Dim theDataPorts = theUnit.GetTcpDataPorts
                    For x = 0 To theDataPorts.Count - 1
                        If Not theDataPorts Is Nothing Then
                            mydataports_str &= "PORT=" & theDataPorts(x).port.ToString & vbCrLf
                        End If
                    Next
                    mydataports_str &= "END"
                    cmd(i) = mydataports_str
                    OKtoPerform = True

                Case Is = "DATAPORT"
                    Dim mydataports_str As String = "DATAPORT" & vbCrLf & "BEGIN" & vbCrLf
                    For x = 0 To theUnit.dataPortList.Count - 1
                        ' One line per channel with its receiver, followed by one line per sender
                        ' of that channel.
                        mydataports_str &= "ID=" & theUnit.dataPortList(x).controlid & " NAME=" & theUnit.dataPortList(x).name.ToString & " DATATYPE=" & [Enum].GetName(GetType(dataType), theUnit.dataPortList(x).receiver.type) & " RXPORT=" & theUnit.dataPortList(x).port.ToString & " ENABLE=" & theUnit.dataPortList(x).enabled.ToString & vbCrLf
                        For z = 0 To theUnit.dataPortList(x).senders.Count - 1

                            mydataports_str &= "DATATYPE=" & [Enum].GetName(GetType(dataType), theUnit.dataPortList(x).senders(z).type) & " TXADDRESS=" & theUnit.dataPortList(x).senders(z).address.ToString & " TXPORT=" & theUnit.dataPortList(x).senders(z).port & vbCrLf
                        Next

                    Next
                    mydataports_str &= "END"
                    cmd(i) = mydataports_str
                    OKtoPerform = True

            End Select


        Next
        ' Example: "GET ENCODER_1.TCPDATAPORT" with ports 5001 and 5002 sends "STATUS ENCODER_1."
        ' then BEGIN, PORT=5001, PORT=5002 and END, each on its own CRLF line. Upper-casing covers
        ' the whole block, device and packager names included.
        Dim newMessage As String = ""
        If Split(ctlstr, ",").Count > 0 Then
            For i = 0 To Split(ctlstr, ",").Count - 1
                If cmd(i) <> "" Then
                    If i = 0 Then
                        newMessage = cmd(i).ToUpper
                    Else
                        newMessage &= "," & cmd(i).ToUpper
                    End If
                End If
            Next
        Else
            OKtoPerform = False
        End If
        If newMessage <> "" Then
            Me.SendMessage("STATUS " & "ENCODER_" & theUnit.playerid & "." & newMessage & vbCrLf)
        End If

        If OKtoPerform = True Then
            Return (True)
        End If
        Return (False)
    End Function

    Private Function process_sub_messages(ByVal str As String) As Boolean
        Dim OKtoPerform As Boolean = False
        Dim theUnit As EncoderUnit = GetEncoderUnit(str)
        ' An unknown unit returns False, which the caller answers with ERROR IN COMMAND.
        If theUnit Is Nothing Then Return False
        Dim ctlstr = str.Replace("SUB ENCODER_" & theUnit.playerid & ".", "").Trim
        Dim myCommands = Split(ctlstr, ",")
        Dim cmd(myCommands.Count) As String

        For i = 0 To myCommands.Count - 1
            Dim thisCommand = myCommands(i).Trim
        Next
        Dim newMessage As String = ""
        If myCommands.Count > 0 Then

            For i = 0 To myCommands.Count - 1
                If cmd(i) <> "" Then
                    If i = 0 Then
                        newMessage = cmd(i).ToUpper
                    Else
                        newMessage &= "," & cmd(i).ToUpper
                    End If
                End If
            Next
        End If
        If newMessage <> "" Then
            Me.SendMessage("SUB ENCODER_" & theUnit.playerid & "." & newMessage & vbCrLf)
        End If
        If OKtoPerform = True Then
            Return (True)
        End If
        Return (False)
    End Function
    ''' <summary>
    ''' Each item BUILD, EXIT or DELAYTIME removes this unit's id from the matching list and clears
    ''' the matching Boolean. The reply lists the changes, so "UNSUB ENCODER_2.BUILD,EXIT" answers
    ''' "SUB ENCODER_2.BUILD=FALSE,EXIT=FALSE".
    ''' </summary>
    Private Function process_unsub_messages(ByVal str As String) As Boolean
        Dim OKtoPerform As Boolean = False

        Dim theUnit As EncoderUnit = GetEncoderUnit(str)
        If theUnit Is Nothing Then Return False
        Dim ctlstr = str.Replace("UNSUB ENCODER_" & theUnit.playerid & ".", "").Trim
        Dim myCommands = Split(ctlstr, ",")
        Dim cmd(myCommands.Count) As String

        For i = 0 To myCommands.Count - 1
            Dim thisCommand = myCommands(i).Trim
            Select Case thisCommand
                Case Is = "BUILD"
                    subtoBuildList.Remove(theUnit.playerid)
                    ' The Boolean is per session, not per unit, so unsubscribing one unit stops
                    ' broadcastmessage from delivering BUILD messages for every unit to this
                    ' session.
                    Me.subtoBuild = False
                    cmd(i) = "BUILD=FALSE"
                    OKtoPerform = True

                Case Is = "EXIT"
                    subtoExitList.Remove(theUnit.playerid)
                    Me.subtoExit = False
                    cmd(i) = "EXIT=FALSE"
                    OKtoPerform = True

                Case Is = "DELAYTIME"
                    subtoDelayTimeList.Remove(theUnit.playerid)
                    Me.subtoDelayTime = False
                    cmd(i) = "DELAYTIME=FALSE"
                    OKtoPerform = True
            End Select

        Next


        Dim newMessage As String = ""
        If myCommands.Count > 0 Then

            For i = 0 To myCommands.Count - 1
                If cmd(i) <> "" Then
                    If i = 0 Then
                        newMessage = cmd(i).ToUpper
                    Else
                        newMessage &= "," & cmd(i).ToUpper
                    End If
                End If
            Next
        End If
        If newMessage <> "" Then
            Me.SendMessage("SUB ENCODER_" & theUnit.playerid & "." & newMessage & vbCrLf)
        End If
        If OKtoPerform = True Then
            Return (True)
        End If
        Return (False)
    End Function
End Class
