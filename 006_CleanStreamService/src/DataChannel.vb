' Relays data between network ports. Each dataChannel owns one receiver, TCP or UDP as set by dt,
' and copies every payload it receives to each sender in its senders list through the dChannelSend
' interface. The construction order is: the constructor builds the receiver; connect starts the
' receiver on its own thread and then connects the senders; addSend and removeSend connect or
' disconnect a sender as it joins or leaves; close disconnects them all. The senders list is
' shared by these calls and by incoming data, so every change and every fan-out runs under a lock
' on it. udpDataClientSend sends each message as a datagram. tcpDataClientSend keeps a
' TCPConnection open and retries 15 seconds after a drop until it is closed.
Option Compare Text
Imports CleanStreamPrototypes
Imports System.Threading
Imports CCSTimer
Imports System.Collections.Generic
Imports Newtonsoft.Json

''' <summary>
''' UDP destination with no lasting connection. It always reports connected, and connect makes
''' the socket it sends from.
''' </summary>
Public Class udpDataClientSend
	Implements dChannelSend
	''' <summary>
	''' Made by connect and set back to Nothing by disconnect; send uses it, so connect must run
	''' before the first send.
	''' </summary>
	Dim udpClient As Net.Sockets.UdpClient
	Private _address As String
	Private _port As Integer
	''' <summary>
	''' Reached through the interface only by the private ctlid property below.
	''' </summary>
	Public _ctlid As Integer
	Public id As String
	Private _name As String
	Private _initMsg As Byte()
	Private _enabled As Boolean
	Private _loggingEnabled As Boolean
	<JsonIgnore> Public log As log4net.ILog

	ReadOnly Property dataTypeString As String
		Get
			' Gives the enum member's name in upper case, for example "UDP".
			Return System.Enum.GetName(GetType(CleanStreamService.dataType), CleanStreamService.dataType.udp).ToUpper()
		End Get
	End Property

	ReadOnly Property dataType As dataType
		Get
			Return CleanStreamService.dataType.udp
		End Get
	End Property

	''' <summary>
	''' The setter discards its value, so a UDP sender always reports the udp type.
	''' </summary>
	Property type As dataType Implements dChannelSend.type
		Get
			Return CleanStreamService.dataType.udp
		End Get
		Set(value As dataType)

		End Set
	End Property

	Public Property initMsgString As String Implements dChannelSend.initMsgString
		Get
			Return Helpers.asciiOctets2String(initMsg)
		End Get
		Set(value As String)
			' Turns the two-character sequences \n and \r into LF and CR before UTF-8 encoding, so
			' the configured text HELLO\r\n becomes 7 bytes ending in 13 and 10.
			initMsg = Text.Encoding.UTF8.GetBytes(value.Replace("\n", Chr(10)).Replace("\r", Chr(13)))
		End Set
	End Property

	Public Property isConnected As Boolean Implements dChannelSend.isConnected
		Get
			' UDP keeps no session, so there is no state to report and any assigned value is
			' discarded.
			Return True
		End Get
		Set(value As Boolean)

		End Set
	End Property


	Public Property address As String Implements dChannelSend.address
		Get
			Return _address
		End Get
		Set(value As String)
			_address = value
		End Set
	End Property
	Public Property port As Integer Implements dChannelSend.port
		Get
			Return _port
		End Get
		Set(value As Integer)
			_port = value
		End Set
	End Property
	''' <summary>
	''' Maps the interface id onto the public id field, so both names read and write the same value.
	''' </summary>
	Private Property dChannelSend_id As String Implements dChannelSend.id
		Get
			Return id
		End Get
		Set(value As String)
			id = value
		End Set
	End Property
	Property name As String Implements dChannelSend.name
		Get
			Return _name
		End Get
		Set(value As String)
			_name = value
		End Set
	End Property
	Public Property initMsg As Byte() Implements dChannelSend.initMsg
		Get
			Return _initMsg
		End Get
		Set(value As Byte())
			_initMsg = value
		End Set
	End Property
	Public Sub connect() Implements dChannelSend.connect
		' Makes the socket only once, so repeated connect calls keep the existing socket.
		If udpClient Is Nothing Then udpClient = New Net.Sockets.UdpClient()
	End Sub
	Private Property ctlid As Integer Implements dChannelSend.ctlid
		Get
			Return _ctlid
		End Get
		Set(value As Integer)
			_ctlid = value
		End Set
	End Property

	Public Property loggingEnabled As Boolean Implements dChannelSend.loggingEnabled
		Get
			Return _loggingEnabled
		End Get
		Set(value As Boolean)
			_loggingEnabled = value
		End Set
	End Property

	Public Property enabled As Boolean Implements dChannelSend.enabled
		Get
			Return _enabled
		End Get
		Set(value As Boolean)
			_enabled = value
		End Set
	End Property

	Public ReadOnly Property enabledInt As Integer
		Get
			' Gives 1 when enabled and 0 when not.
			Return If(Me.enabled, 1, 0)
		End Get
	End Property

	''' <summary>
	''' Clearing the reference lets a later connect build a fresh socket.
	''' </summary>
	Public Sub disconnect() Implements dChannelSend.disconnect
		udpClient.Close()
		udpClient = Nothing
	End Sub

	Public Sub send(data() As Byte) Implements dChannelSend.send
		' A disabled sender drops the data without sending or logging it.
		If enabled Then
			' Each datagram names its endpoint, so a changed address or port applies to the next
			' message; an unconnected socket gets no "connection refused" from a destination that
			' is down.
			udpClient.Send(data, data.Length, address, port)
			If loggingEnabled Then
				' The log decodes the payload as UTF-8 text, whatever bytes it holds.
				log.Info("[UDP TX] - " & address & ":" & port & " - " & Text.Encoding.UTF8.GetString(data))
			End If
		End If
	End Sub

End Class
''' <summary>
''' Sends to a TCP endpoint over a TCPConnection and reconnects it after a drop or a socket error
''' until closeConnect is called.
''' </summary>
Public Class tcpDataClientSend
	Implements dChannelSend
	Public txport As Integer
	Public txaddress As String
	Public name As String
	Public _ctlid As Integer
	Public id As String
	''' <summary>
	''' Replaced on every StartConnect and set to Nothing by closeConnect.
	''' </summary>
	Public tcpCtx As TCPConnection
	Private _connected As Boolean
	Public initMsg As Byte()
	''' <summary>
	''' When True, initMsg goes out right after every successful connect, including each reconnect.
	''' </summary>
	Public sendInitMsg As Boolean
	''' <summary>
	''' Set by closeConnect, this flag stops reconnects. Nothing in this class sets it back to
	''' False, so a later connect still opens a link but no retries follow a drop.
	''' </summary>
	Public closeDown As Boolean
	Private _enabled As Boolean
	Private _loggingEnabled As Boolean

	<JsonIgnore> Public log As log4net.ILog

	Public Sub closeConnect()
		' The flag is set before Disconnect is called, so a Disconnected event raised by that call
		' does not schedule a new reconnect.
		closeDown = True
		If (Not tcpCtx Is Nothing) Then
			tcpCtx.Disconnect()
			tcpCtx = Nothing
		End If
	End Sub

	Public Sub StartConnect()
		' The previous connection is disconnected and disposed before a new one is built, so only
		' one connection exists per sender.
		If (Not tcpCtx Is Nothing) Then
			tcpCtx.Disconnect()
			tcpCtx.Dispose()
			tcpCtx = Nothing
		End If
		tcpCtx = New TCPConnection(txaddress, txport)
		' The handlers are attached before Connect is called, so the Connected event cannot fire
		' before anything listens to it.
		AddHandler tcpCtx.Connected, AddressOf ctxConnected
		AddHandler tcpCtx.Disconnected, AddressOf Disconnected
		AddHandler tcpCtx.SockError, AddressOf SocketError
		AddHandler tcpCtx.DataReceived, AddressOf DataReceived
		tcpCtx.Connect()
	End Sub

	Public Sub sendData(data As Byte())
		' Sends directly and skips the enabled check and the logging that send applies.
		tcpCtx.SendData(data)
	End Sub

	''' <summary>
	''' Sets the connected state before it sends initMsg.
	''' </summary>
	Public Sub ctxConnected(sender As TCPConnection)
		isConnected = True
		If sendInitMsg Then
			tcpCtx.SendData(initMsg)
		End If
	End Sub

	''' <summary>
	''' Incoming data on the sending connection is ignored.
	''' </summary>
	Public Sub DataReceived(ByVal sender As TCPConnection, ByVal Data As String, ByVal BytesReceived As Long)

	End Sub

	Public Sub Disconnected(ByVal sender As TCPConnection)
		isConnected = False
		If Not closeDown Then
			' Tries again 15000 ms after the drop. The returned Task is not awaited, so this
			' handler returns at once.
			Execute(AddressOf StartConnect, 15000)
		End If
	End Sub

	Public Sub SocketError(ByVal message As String, sender As TCPConnection)
		' A socket error marks the sender disconnected and takes the same delayed retry path as a
		' drop.
		isConnected = False
		If Not closeDown Then
			Execute(AddressOf StartConnect, 15000)
		End If
	End Sub

	Public Async Function Execute(action As Action, timeoutInMilliseconds As Integer) As Task
		Await Task.Delay(timeoutInMilliseconds)
		' closeDown is checked again after the delay, so a close during the 15-second wait cancels
		' the pending reconnect.
		If Not closeDown Then
			action.Invoke()
		End If
	End Function

	ReadOnly Property dataTypeString As String
		Get
			Return System.Enum.GetName(GetType(dataType), dataType.tcp).ToUpper()
		End Get
	End Property


	Property type As dataType Implements dChannelSend.type
		Get
			' The setter discards its value, so this sender always reports tcp.
			Return dataType.tcp
		End Get
		Set(value As dataType)

		End Set
	End Property

	Public Property initMsgString As String Implements dChannelSend.initMsgString
		Get
			Return Helpers.asciiOctets2String(initMsg)
		End Get
		Set(value As String)
			' Applies the same \n and \r substitution as the UDP sender.
			initMsg = Text.Encoding.UTF8.GetBytes(value.Replace("\n", Chr(10)).Replace("\r", Chr(13)))
		End Set
	End Property

	Public Property isConnected As Boolean Implements dChannelSend.isConnected
		Get
			Return _connected
		End Get
		Set(value As Boolean)
			_connected = value
		End Set
	End Property


	Public Property address As String Implements dChannelSend.address
		Get
			Return txaddress
		End Get
		Set(value As String)
			txaddress = value
		End Set
	End Property
	Public Property port As Integer Implements dChannelSend.port
		Get
			Return txport
		End Get
		Set(value As Integer)
			txport = value
		End Set
	End Property

	''' <summary>
	''' The interface can read id but cannot change it, because the setter discards its value.
	''' </summary>
	Private Property dChannelSend_id As String Implements dChannelSend.id
		Get
			Return id
		End Get
		Set(value As String)

		End Set
	End Property

	Private Property dChannelSend_name As String Implements dChannelSend.name
		Get
			Return name
		End Get
		Set(value As String)
			name = value
		End Set
	End Property
	''' <summary>
	''' The interface setter discards its value, so initMsg changes only through the public field or
	''' initMsgString.
	''' </summary>
	Private Property dChannelSend_initMsg As Byte() Implements dChannelSend.initMsg
		Get
			Return initMsg
		End Get
		Set(value As Byte())

		End Set
	End Property
	Private Property ctlid As Integer Implements dChannelSend.ctlid
		Get
			Return _ctlid
		End Get
		Set(value As Integer)
			_ctlid = value
		End Set
	End Property

	Public Property enabled As Boolean Implements dChannelSend.enabled
		Get
			Return _enabled
		End Get
		Set(value As Boolean)
			_enabled = value
		End Set
	End Property

	Public Property loggingEnabled As Boolean Implements dChannelSend.loggingEnabled
		Get
			Return _loggingEnabled
		End Get
		Set(value As Boolean)
			_loggingEnabled = value
		End Set
	End Property

	Public Sub connect() Implements dChannelSend.connect
		' connect and disconnect map onto StartConnect and closeConnect.
		StartConnect()
	End Sub
	Public Sub disconnect() Implements dChannelSend.disconnect
		closeConnect()
	End Sub

	Public Sub send(data As Byte()) Implements dChannelSend.send
		' Sends only when enabled, through the current tcpCtx.
		If enabled Then
			tcpCtx.SendData(data)
			If loggingEnabled Then
				log.Info("[TCP TX] - " & address & ":" & port & " - " & Text.Encoding.UTF8.GetString(data))
			End If
		End If

	End Sub
End Class
''' <summary>
''' Receives on one port and fans each payload out to every registered sender.
''' </summary>
Public Class dataChannel
	Public id As String
	Public dt As dataType
	Public receiver As dChannelReceive
	Public senders As New List(Of dChannelSend)
	''' <summary>
	''' In this class the scheduler is used only by DumpQueuedCommand.
	''' </summary>
	Public scheduler As New Scheduler()
	Public controlid As Integer = 0
	Public name As String = ""
	Public enabled As Boolean = True
	Public _loggingEnabled As Boolean = False
	Public rxThread As Thread
	Property loggingEnabled As Boolean
		Get
			Return _loggingEnabled
		End Get
		Set(value As Boolean)
			_loggingEnabled = value
		End Set
	End Property

	Private _port As Integer
	<JsonIgnore> Public delayunit As EncoderUnit
	<JsonIgnore> Public log As log4net.ILog

	''' <summary>
	''' An empty portid gets a new GUID as its id. The id then names the logger and its file
	''' appender, which writes under logs\dataports\Delay_&lt;playerid&gt;. The log argument is not
	''' stored, because Me.log is always the logger made here. buildPort runs last, so a receiver
	''' exists when construction ends.
	''' </summary>
	Public Sub New(ByVal dt As dataType, ByVal port As Integer, ByRef delayunit As EncoderUnit, ByRef log As log4net.ILog, ByVal controlid As Integer, Optional portid As String = "")
		Me.delayunit = delayunit
		If portid = "" Then
			Me.id = System.Guid.NewGuid.ToString()
		Else
			id = portid
		End If
		Me._port = port
		Me.controlid = controlid
		Me.dt = dt
		Me.log = log4net.LogManager.GetLogger("DataPortAppender" + Me.id)
		log4net.Config.BasicConfigurator.Configure()
		Logger4net.SetLevel("DataPortAppender" + Me.id, "INFO")
		Dim fileAppender As log4net.Appender.IAppender = Logger4net.CreateFileAppender("DataPortAppender_" + Me.id, AppDomain.CurrentDomain.BaseDirectory & "\logs\dataports\Delay_" & delayunit.playerid & "\rxdataserver.log")
		Logger4net.AddAppender2(Me.log, fileAppender)
		buildPort()
	End Sub

	ReadOnly Property dataTypeString As String
		Get
			Return System.Enum.GetName(GetType(dataType), dt).ToUpper()
		End Get
	End Property

	Property port As Integer
		Get
			Return _port
		End Get
		Set(value As Integer)
			_port = value
		End Set
	End Property

	Public Sub buildPort()
		' Only tcp and udp build a receiver; any other dt leaves receiver Nothing before
		' AddHandler runs.
		If dt = dataType.tcp Then
			receiver = New tcpDataReceive(port, Me.id)
		ElseIf dt = dataType.udp Then
			receiver = New udpDataReceive(port, Me.id)
		End If
		AddHandler receiver.dataReceived, New dChannelReceive.dataReceivedEventHandler(AddressOf Me.dataReceived)
	End Sub

	Public Sub reBuildPort()
		' Detaches the old handler first so the discarded receiver can no longer deliver data. The
		' new receiver uses the current dt and port but is not started here.
		RemoveHandler receiver.dataReceived, New dChannelReceive.dataReceivedEventHandler(AddressOf Me.dataReceived)
		receiver.disconnect()
		receiver = Nothing
		buildPort()
	End Sub

	Public Sub connect()
		' The receiver's connect runs on rxThread, so this method returns without waiting for it.
		' Senders are then connected one by one on the calling thread.
		rxThread = New Threading.Thread(Sub() receiver.connect())
		rxThread.Start()
		senders.ForEach(Sub(x) x.connect())
	End Sub

	Public Sub addSend(ByVal send As dChannelSend)
		' A sender already in the list is ignored, so it is never added or connected twice.
		If Not senders.Contains(send) Then
			SyncLock senders
				senders.Add(send)
				send.connect()
			End SyncLock
		End If
	End Sub

	Public Sub removeSend(ByVal send As dChannelSend)
		' Only a listed sender is disconnected, and it is removed under the same lock that sendMsg
		' holds.
		If senders.Contains(send) Then
			SyncLock senders
				send.disconnect()
				senders.Remove(send)
			End SyncLock
		End If
	End Sub

	''' <summary>
	''' Handles the receiver's dataReceived event. The length argument is not used; the whole data
	''' array is logged and forwarded. While disabled, the data is neither logged nor forwarded.
	''' </summary>
	Public Sub dataReceived(ByVal data() As Byte, ByVal length As Integer)
		If enabled = True AndAlso loggingEnabled Then
			log.Info("[DELAY_" & delayunit.playerid & " DATA PORT: " & If(receiver.type = dataType.udp, "UDP", "TCP") & " PORT: " & receiver.port & " RX]: " & Text.Encoding.UTF8.GetString(data))
		End If
		If enabled = True Then
			sendMsg(data)
		End If
	End Sub

	Public Sub DumpQueuedCommand()
		scheduler.DumpScheduledTasks()
	End Sub

	Public Sub close()
		' Only the senders are disconnected and cleared here; the receiver is left as it is.
		SyncLock senders
			For i As Integer = 0 To senders.Count - 1
				senders(i).disconnect()
			Next
			senders.Clear()
		End SyncLock
	End Sub

	Public Sub sendMsg(ByVal data() As Byte)
		' The lock is held for the whole fan-out, so addSend, removeSend and close wait until
		' every sender has sent.
		SyncLock senders
			senders.ForEach(Sub(x) x.send(data))
		End SyncLock
	End Sub

End Class

''' <summary>
''' Holds an id, an IP and a mask, with no behaviour of its own.
''' </summary>
Public Class accessList
	Public id As String
	Public ip As String
	Public mask As String
End Class
