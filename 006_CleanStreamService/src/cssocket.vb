' Runs one WebSocket session that streams binary meter frames built from a shared list of encoder
' units, and accepts JSON control messages that change what is sent and how often. The constructor
' starts a timer at the slow interval. Each tick does nothing until metering is switched on; after
' that it builds a frame with GetMeterData and sends it while the socket is open. The control
' flags and the timer interval are written by the message handler and read on the timer thread.
' Option Compare Text makes the control-string comparisons case-insensitive.
Option Compare Text
Imports WebSocketSharp
Imports WebSocketSharp.Server

Public Class cssocket
    Inherits WebSocketBehavior
    Public EncoderUnits As List(Of EncoderUnit)
    Public SendAxiaMessage As Boolean = False

    Public SendDebugMessage As Boolean = False
    Public SendMeterMessage As Boolean = False
    ''' <summary>
    ''' Intervals in milliseconds; the session starts at slowmeter, and fastmeter is used for debug
    ''' or fast metering.
    ''' </summary>
    Public slowmeter As Integer = 1000
    Public fastmeter As Integer = 100
    Public metertimer As Timers.Timer


    ''' <summary>
    ''' Keeps a reference to the caller's list, so units added to it later show up in the frames.
    ''' </summary>
    Public Sub New(ByVal EncoderUnits As List(Of EncoderUnit))
        Me.EncoderUnits = EncoderUnits
        metertimer = New Timers.Timer With {
            .Interval = slowmeter
        }
        AddHandler metertimer.Elapsed, AddressOf metertimerelapsed
        metertimer.Start()
        metertimer.Enabled = True
    End Sub

    Property MeterTimerInterval As Integer
        Get
            Return metertimer.Interval
        End Get
        Set(value As Integer)
            metertimer.Interval = value
        End Set
    End Property

    ''' <summary>
    ''' Frame layout: bytes 60,38, then one block per unit, then 38,38,62 and three system bytes.
    ''' Returns Nothing if anything throws, and the caller then skips the send.
    ''' </summary>
    Public Function GetMeterData() As Byte()

        Try
            Dim startPacket() As Byte = {60, 38}
            Dim endPacket() As Byte = {38, 62}
            Dim allComponents As New List(Of Byte())
            allComponents.Add(startPacket)
            For i = 0 To EncoderUnits.Count - 1
                Dim componentPackages As New List(Of Byte())
                Dim rtppackets = EncoderUnits(i).RTPPacketsPerSecond
                Dim rtpbytesreceived = EncoderUnits(i).RTPBytesReceived
                Dim sourceIP As Byte() = {0, 0, 0, 0}
                If Not (String.IsNullOrEmpty(EncoderUnits(i).RTPSourceAddress)) Then
                    Dim ipAddress As Global.System.Net.IPAddress = Nothing
                    If Global.System.Net.IPAddress.TryParse(EncoderUnits(i).RTPSourceAddress, ipAddress) Then
                        sourceIP = ipAddress.GetAddressBytes
                    End If
                End If
                '// id, outleftdb, outrightdb, inleftdb, inrightdb, internaldelayoffst, rtpconnected, rtptotal, processorenabled, rtmpcount, icecastconnected,
                '// icecasttotal, icecastcount, rtppackets/sec, 4 bytes of rtpbyesreceived, 4 bytes of IP address of source

                Dim componentheader() As Byte = {0, 0, EncoderUnits(i).playerid, If(EncoderUnits(i).outLeftDB < 0, Math.Min((EncoderUnits(i).outLeftDB * -1) + 128, 255), EncoderUnits(i).outLeftDB), If(EncoderUnits(i).outRightDB < 0, Math.Min((EncoderUnits(i).outRightDB * -1) + 128, 255), EncoderUnits(i).outRightDB), If(EncoderUnits(i).inLeftDB < 0, Math.Min((EncoderUnits(i).inLeftDB * -1) + 128, 255), EncoderUnits(i).inLeftDB), If(EncoderUnits(i).inRightDB < 0, Math.Min((EncoderUnits(i).inRightDB * -1) + 128, 255), EncoderUnits(i).inRightDB), Math.Min(Math.Max(EncoderUnits(i).InternalDelayOffsetMS, 0), 255), EncoderUnits(i).OutputConnected, EncoderUnits(i).OutputTotal, If(EncoderUnits(i).ProcessorEnabled, "1", "0"), EncoderUnits(i).RTMPPackageManagers.Count, EncoderUnits(i).IcecastOutputConnected, EncoderUnits(i).IcecastOutputTotal, EncoderUnits(i).IcecastPackageManagers.Count, rtppackets >> 8 And &HFF, rtppackets And &HFF, rtpbytesreceived >> 24 And &HFF, rtpbytesreceived >> 16 And &HFF, rtpbytesreceived >> 8 And &HFF, rtpbytesreceived And &HFF, sourceIP(0), sourceIP(1), sourceIP(2), sourceIP(3)}
                ' The 25-byte header above sends a negative dB value as 128 plus its magnitude,
                ' capped at 255, so -20 becomes 148 and 0 or above is sent as is. Multi-byte
                ' counts are sent high byte first.
                componentPackages.Add(componentheader)
                For Each rtmpmanager In EncoderUnits(i).RTMPPackageManagers
                    Dim rtmppackage() As Byte
                    ' Five bytes per RTMP output, using the same dB mapping without the 255 cap,
                    ' then the buffered milliseconds as a high byte and a low byte.
                    rtmppackage = {rtmpmanager.Id, If(rtmpmanager.outLeftDB < 0, (rtmpmanager.outLeftDB * -1) + 128, rtmpmanager.outLeftDB), If(rtmpmanager.outRightDB < 0, (rtmpmanager.outRightDB * -1) + 128, rtmpmanager.outRightDB), rtmpmanager.rtmpBuffer.BufferedDurationMilliseconds >> 8, rtmpmanager.rtmpBuffer.BufferedDurationMilliseconds And &HFF}
                    componentPackages.Add(rtmppackage)
                Next
                For Each icecastmanager In EncoderUnits(i).IcecastPackageManagers
                    Dim icecastpackage() As Byte
                    icecastpackage = {icecastmanager.Id, If(icecastmanager.outLeftDB < 0, (icecastmanager.outLeftDB * -1) + 128, icecastmanager.outLeftDB), If(icecastmanager.outRightDB < 0, (icecastmanager.outRightDB * -1) + 128, icecastmanager.outRightDB), icecastmanager.icecastBuffer.BufferedDurationMilliseconds >> 8, icecastmanager.icecastBuffer.BufferedDurationMilliseconds And &HFF}
                    componentPackages.Add(icecastpackage)
                Next
                ' The block length counts the header itself, so a unit with two RTMP outputs and
                ' one Icecast output gives 25 + 15 = 40, written as 0, 40. This works even though
                ' the header was already added to the list, because the list holds the same array.
                Dim totalcomponentlength = componentPackages.Sum(Function(b) b.Length)
                componentheader(0) = totalcomponentlength >> 8 And &HFF
                componentheader(1) = totalcomponentlength And &HFF
                allComponents.AddRange(componentPackages)
            Next
            allComponents.Add(endPacket)
            ' CPU is rounded and clamped to 0 to 255. RAM in MB is split into two bytes, so 1500
            ' becomes 5, 220.
            Dim cpuUsagePercentage As Byte = Math.Min(Math.Max(Math.Round(Http.CachedCpuUsage), 0), 255)
            Dim usedRamMB As Integer = Math.Round(Http.CachedRamUsage)
            Dim system() As Byte = {cpuUsagePercentage, usedRamMB >> 8 And &HFF, usedRamMB And &HFF}
            allComponents.Add(system)
            ' Minus one because a VB array declaration takes the upper bound, not the length.
            Dim totalLength = allComponents.Sum(Function(b) b.Length) - 1
            Dim toSend(totalLength) As Byte
            Dim offset As Integer = 0
            For Each b In allComponents
                Array.Copy(b, 0, toSend, offset, b.Length)
                offset += b.Length
            Next
            ' Restarts the timer here as well as in the tick handler.
            metertimer.Start()
            Return toSend
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    Protected Overrides Sub OnOpen()
    End Sub

    Protected Overrides Sub OnMessage(e As MessageEventArgs)
        ' Text frames only; JSON that does not start with "{" is ignored.
        HandleWebSocketReceive(e.Data)
    End Sub
    ''' <summary>
    ''' Any parse error or missing "control" key is swallowed, and unknown control values change
    ''' nothing. "debugmsgon" also turns on metering, switches to the fast interval and replies with
    ''' a text frame.
    ''' </summary>
    Sub HandleWebSocketReceive(ByVal command As String)
        Try
            If command.Trim.StartsWith("{") Then
                Dim msg = Newtonsoft.Json.Linq.JObject.Parse(command)
                Dim control = msg.GetValue("control").ToString
                If control = "axiamsgon" Then
                    SendAxiaMessage = True
                ElseIf control = "axiamsgoff" Then
                    SendAxiaMessage = False
                ElseIf control = "debugmsgon" Then
                    SendDebugMessage = True
                    SendMeterMessage = True
                    MeterTimerInterval = fastmeter
                    Send("Websocket Debug ON")
                ElseIf control = "metermsgon" Then
                    SendMeterMessage = True
                ElseIf control = "metermsgoff" Then
                    SendMeterMessage = False
                ElseIf control = "fastmetermsgon" Then
                    MeterTimerInterval = fastmeter
                ElseIf control = "slowmetermsgon" Then
                    MeterTimerInterval = slowmeter
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    Protected Overrides Sub OnClose(e As CloseEventArgs)
        ' Disposing the timer stops further ticks for this closed session.
        metertimer.Dispose()
    End Sub

    Protected Overrides Sub OnError(e As ErrorEventArgs)
    End Sub

    ''' <summary>
    ''' Stops the timer before building the frame so a slow build or send cannot overlap the next
    ''' tick, then restarts it. If the socket is no longer open, it closes the socket instead of
    ''' sending.
    ''' </summary>
    Private Sub metertimerelapsed()
        If (SendMeterMessage) Then
            metertimer.Stop()
            If State = WebSocketState.Open Then
                Dim meterData = GetMeterData()
                If meterData IsNot Nothing Then Context?.WebSocket?.Send(meterData)
            Else
                Context.WebSocket.Close()
            End If
            metertimer.Start()
        End If
    End Sub
End Class
