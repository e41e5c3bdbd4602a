Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports System.Xml
Imports CleanStreamService
Imports NAudio.Wave
Imports WebSocketSharp
Imports Xunit

''' <summary>
''' Issue 15: Axia Livewire GPIO (LWRP), GPIO control of units, Wheatstone blades and Ember+.
''' </summary>
Public Class GpioTests

    ''' <summary>
    ''' Stands in for a TCP peer on 127.0.0.1 (an Axia node's LWRP port, a blade, an Ember+
    ''' consumer): keeps all text it receives and sends text to every client.
    ''' </summary>
    Private NotInheritable Class Peer
        Implements IDisposable
        Public ReadOnly Port As Integer
        Private listener As TcpListener
        Private ReadOnly clients As New ConcurrentQueue(Of TcpClient)
        Private ReadOnly text As New StringBuilder()

        ''' <summary>A server on port (0: a free one), listening unless listen is False.</summary>
        Public Sub New(Optional port As Integer = 0, Optional listen As Boolean = True)
            Me.Port = If(port = 0, FreePort(), port)
            If listen Then Start()
        End Sub

        ''' <summary>A client of the server on port.</summary>
        Public Shared Function ClientOf(port As Integer) As Peer
            Dim p As New Peer(port, False)
            Dim c As New TcpClient()
            c.Connect(IPAddress.Loopback, port)
            p.Read(c)
            Return p
        End Function

        Public Sub Start()
            listener = New TcpListener(IPAddress.Loopback, Port)
            listener.Start()
            Dim l = listener
            Dim t As New Thread(Sub()
                                    Try
                                        While True
                                            Read(l.AcceptTcpClient())
                                        End While
                                    Catch ex As Exception
                                    End Try
                                End Sub) With {.IsBackground = True}
            t.Start()
        End Sub

        Private Sub Read(c As TcpClient)
            clients.Enqueue(c)
            Dim t As New Thread(Sub()
                                    Dim buffer(4095) As Byte
                                    Try
                                        Dim n = c.GetStream().Read(buffer, 0, buffer.Length)
                                        While n > 0
                                            SyncLock text
                                                text.Append(Encoding.UTF8.GetString(buffer, 0, n))
                                            End SyncLock
                                            n = c.GetStream().Read(buffer, 0, buffer.Length)
                                        End While
                                    Catch ex As Exception
                                    End Try
                                End Sub) With {.IsBackground = True}
            t.Start()
        End Sub

        Public ReadOnly Property Received As String
            Get
                SyncLock text
                    Return text.ToString()
                End SyncLock
            End Get
        End Property

        Public ReadOnly Property ClientCount As Integer
            Get
                Return clients.Count
            End Get
        End Property

        Public Sub Send(s As String)
            Dim data = Encoding.ASCII.GetBytes(s)
            For Each c In clients
                Try
                    c.GetStream().Write(data, 0, data.Length)
                Catch ex As Exception
                End Try
            Next
        End Sub

        ''' <summary>Stops listening and drops every client.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If listener IsNot Nothing Then listener.Stop()
            Dim c As TcpClient = Nothing
            While clients.TryDequeue(c)
                c.Close()
            End While
        End Sub
    End Class

    ''' <summary>
    ''' The service with useAxia on and the node as its Axia receiver (LWRP at node.Port), a blade
    ''' when bladePort > 0, Ember+ when ember; one RTP unit "Studio" (player 1) loaded through
    ''' LoadPlayerSettings, with the GPIO ports of its node.
    ''' </summary>
    Private NotInheritable Class GpioRig
        Implements IDisposable
        Public ReadOnly Svc As New TestService()
        Public ReadOnly Unit As EncoderUnit
        Public ReadOnly WebPort As Integer

        Public Sub New(nodePort As Integer, Optional bladePort As Integer = 0, Optional ember As Boolean = False, Optional ports As String = "")
            If ember Then CleanStream.EmberPlusPort = FreePort()
            Dim doc = WriteSettings(Sub(d)
                                        Dim g = d.SelectSingleNode("/configuration/globalSettings")
                                        g.SelectSingleNode("useAxia").InnerText = "True"
                                        g.SelectSingleNode("useEmberPlus").InnerText = ember.ToString
                                        g.SelectSingleNode("AxiaReceivers").InnerXml = "<AxiaReceiver><IpAddress>127.0.0.1</IpAddress><Port>" & nodePort & "</Port><LoggingEnabled>False</LoggingEnabled><Name>Node</Name><Id>2</Id></AxiaReceiver>"
                                        If bladePort > 0 Then g.SelectSingleNode("wheatstoneBlade").InnerXml = "<blade><address>127.0.0.1:" & bladePort & "</address><guid>b1ade000-0000-4000-8000-000000000001</guid><name>Blade1</name></blade>"
                                    End Sub)
            WebPort = CInt(Setting(doc, "webPort"))
            Svc.StartService()
            Dim rtpPort As Integer
            Using probe As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
                rtpPort = CType(probe.Client.LocalEndPoint, IPEndPoint).Port
            End Using
            Unit = LoadUnits(Svc, "<EncoderUnit><FriendlyName>Studio</FriendlyName><AudioInputMode>RTP</AudioInputMode>" &
                "<AudioInput><FriendlyName>Studio</FriendlyName><Type>RTP</Type><BindAddress>127.0.0.1</BindAddress><MulticastAddress>239.192.0.32</MulticastAddress><MulticastPort>" & rtpPort & "</MulticastPort></AudioInput>" &
                "<Settings><PlayerID>1</PlayerID><AudioDelay>0</AudioDelay></Settings>" & ports & "</EncoderUnit>").Single()
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Svc.StopService()
        End Sub
    End Class

    Private Const Lwrp As String = "VER LWRP:1.4.2 DEVN:""xNode"" SYSV:2.1.0 NSRC:8 NDST:8 NGPI:8 NGPO:8" & vbCrLf

    ' Job 1: the service connects to the node, reads VER, GPI and GPO into its state and
    ' broadcasts them; CFG GPO sets the snake mode of the enabled ports of that group and saves.
    <Fact>
    Public Sub NodeStateIsReadAndBroadcastAndCfgGpoSetsSnakeMode()
        Using node As New Peer(), rig As New GpioRig(node.Port)
            Dim enabledPort As New AxiaControl(3) With {.pingroup = "146"}
            Dim disabledPort As New AxiaControl(4) With {.pingroup = "146", .enabled = False}
            rig.Unit.ControlPorts.AddRange({enabledPort, disabledPort})
            Dim texts As New ConcurrentQueue(Of String)
            Using ws As New WebSocket("ws://127.0.0.1:" & rig.WebPort & "/")
                AddHandler ws.OnMessage, Sub(s, e) texts.Enqueue(e.Data)
                ws.Connect()
                ws.Send("{""control"":""axiamsgon""}")
                Assert.True(WaitFor(Function() node.Received.Contains("VER" & vbCrLf)), "the service logs in and asks VER: " & node.Received)
                Thread.Sleep(300)
                node.Send(Lwrp & "GPI 9" & vbCrLf & "GPI 1 hhlhh" & vbCrLf & "GPO 146 lhhhh" & vbCrLf & "CFG GPO 146 SRCA:""153"" FUNC:0" & vbCrLf)
                Assert.True(WaitFor(Function() enabledPort.snakeMode = "153"), "CFG GPO sets the snake mode")
                Assert.True(WaitFor(Function() texts.Any(Function(t) t.Contains("GPO 146 lhhhh")), 5000), String.Join("|", texts))
            End Using
            Assert.Equal("", disabledPort.snakeMode)
            ' Issue 32 find 15: deleting a GPO port clears its source with an empty value.
            rig.Unit.DeleteGPOPort(146)
            Assert.True(WaitFor(Function() node.Received.Contains("CFG GPO 146 SRCA:""""" & vbCrLf)), node.Received)
            Assert.True(rig.Svc.AxiaGpioObj.AxiaConnected)
            Assert.Equal(8, rig.Svc.AxiaGpioObj.ngpo)
            Assert.Equal("""xNode""", rig.Svc.AxiaGpioObj.devn)
            Assert.Equal("hhlhh", rig.Svc.gpilist(1))
            Assert.Equal("lhhhh", rig.Svc.gpolist(146))
            Assert.Contains(texts, Function(t) t.Contains("axiagpio") AndAlso t.Contains("xNode"))
            Assert.Contains(texts, Function(t) t.Contains("GPI 1 hhlhh"))
            ' Saved: the unit loaded in memory is now in Settings.xml.
            Dim saved As New XmlDocument()
            Assert.True(WaitFor(Function()
                                    Try
                                        saved.Load(SettingsPath)
                                        Return saved.SelectNodes("//Cleanstream/EncoderUnit").Count = 1
                                    Catch ex As Exception
                                        Return False
                                    End Try
                                End Function), "SaveSettings ran")
        End Using
    End Sub

    ' Job 2: a changed GPO pin of an enabled control port drives the unit: a pulse pin pulses its
    ' status pin (L, then H 300 ms later), a static pin follows; a disabled port does nothing.
    <Fact>
    Public Sub GpoLineOnEnabledControlPortActsOnUnit()
        Using node As New Peer(), rig As New GpioRig(node.Port)
            rig.Unit.ControlPorts.Add(New AxiaControl(3) With {.pingroup = "146", .Pin1 = AxiaControl.ControlType.pulse1, .Pin2 = AxiaControl.ControlType.static2})
            rig.Unit.ControlPorts.Add(New AxiaControl(4) With {.pingroup = "146", .Pin3 = AxiaControl.ControlType.static3, .enabled = False})
            rig.Unit.StatusPorts.Add(New AxiaStatus(5) With {.Pin1 = AxiaStatus.Status.pulse1, .Pin2 = AxiaStatus.Status.static2, .Pin3 = AxiaStatus.Status.static3})
            Assert.True(WaitFor(Function() rig.Svc.AxiaGpioObj.AxiaConnected AndAlso node.Received.Contains("VER")))
            node.Send("GPO 146 LLLhh" & vbCrLf)
            Assert.True(WaitFor(Function() node.Received.Contains("GPI 5 Hxxxx"), 5000), node.Received)
            Dim sent = node.Received
            Assert.True(sent.IndexOf("GPI 5 Lxxxx" & vbCrLf) < sent.IndexOf("GPI 5 Hxxxx" & vbCrLf))
            Assert.Contains("GPI 5 xLxxx" & vbCrLf, sent)
            node.Send("GPO 146 hHhhh" & vbCrLf)
            Assert.True(WaitFor(Function() node.Received.Contains("GPI 5 xHxxx"), 5000), node.Received)
            Thread.Sleep(400)
            Assert.DoesNotContain("xxLxx", node.Received)
            Assert.Equal(1, CountOf(node.Received, "GPI 5 Lxxxx"))
        End Using
    End Sub

    ' Job 3: a unit's status change (playback stopped) goes to the node as GPI, to the blade as
    ' SLIO and to the Ember+ consumers; the blade comes back from SaveSettings as it was loaded.
    <Fact>
    Public Sub StatusChangeReachesNodeBladeAndEmber()
        Using node As New Peer(), blade As New Peer(), rig As New GpioRig(node.Port, blade.Port, True)
            rig.Unit.StatusPorts.Add(New AxiaStatus(7) With {.Pin2 = AxiaStatus.Status.playbackstopped})
            rig.Unit.WSStatusPorts.Add(New WSStatus(12) With {.Server = "Blade1", .StatusObj = AxiaStatus.Status.playbackstopped})
            Using consumer = Peer.ClientOf(CleanStream.EmberPlusPort)
                Assert.True(WaitFor(Function() rig.Svc.AxiaGpioObj.AxiaConnected AndAlso blade.ClientCount = 1 AndAlso rig.Svc.emberplus.ClientList.Count = 1))
                Assert.True(WaitFor(Function() rig.Svc.wheatstoneblades.Values.Cast(Of TCPConnection).Single().IsConnected))
                rig.Unit.ErrorPlayBackStopped(Nothing, New StoppedEventArgs())
                Assert.True(WaitFor(Function() node.Received.Contains("GPI 7 xLxxx" & vbCrLf), 5000), node.Received)
                Assert.True(WaitFor(Function() blade.Received = "<SLIO:12|LVL:1>" & vbCrLf, 5000), blade.Received)
                Assert.True(WaitFor(Function() consumer.Received = "CleanStream/Player_1/playbackstopped=True" & vbLf, 5000), consumer.Received)
            End Using
            rig.Svc.SaveSettings()
            Dim saved As New XmlDocument()
            saved.Load(SettingsPath)
            Assert.Equal("127.0.0.1:" & blade.Port, saved.SelectSingleNode("//wheatstoneBlade/blade/address").InnerText)
            Assert.Equal("Blade1", saved.SelectSingleNode("//wheatstoneBlade/blade/name").InnerText)
        End Using
    End Sub

    ' Job 4: a refused connection is retried after 5 s; past connectMax errors Axia GPIO is off.
    <Fact>
    Public Sub LostConnectionIsRetriedThenSwitchedOff()
        Using node As New Peer(listen:=False), rig As New GpioRig(node.Port)
            rig.Svc.AxiaGpioObj.connectMax = 2
            Assert.True(WaitFor(Function() rig.Svc.AxiaGpioObj.connectCounter = 1), "the refused connection counts one error")
            node.Start()
            Assert.True(WaitFor(Function() rig.Svc.AxiaGpioObj.AxiaConnected AndAlso node.Received.Contains("VER")), "the retry connects")
            Assert.True(rig.Svc.AxiaGpioObj.useAxia)
            node.Dispose()
            Assert.True(WaitFor(Function() rig.Svc.AxiaGpioObj.connectCounter = 2), "each error counts one")
            Assert.True(rig.Svc.AxiaGpioObj.useAxia)
            Assert.True(WaitFor(Function() Not rig.Svc.AxiaGpioObj.useAxia), "the third error switches Axia GPIO off")
            Assert.False(rig.Svc.AxiaGpioObj.AxiaConnected)
        End Using
    End Sub

    ''' <summary>
    ''' The four port lists of a unit's Settings.xml node: control port 146 (pin 1 pulse1, pin 5
    ''' reload), status port 147 (pin 1 pulse1), and a Wheatstone control and status port.
    ''' </summary>
    Private Const PortsXml As String =
        "<axiaControlPorts><axiaControlPort><Port>146</Port><Pin1>pulse1</Pin1><Pin2>none</Pin2><Pin3>none</Pin3><Pin4>none</Pin4><Pin5>reload</Pin5>" &
        "<enabled>True</enabled><pingroup>146</pingroup><snakeMode>153</snakeMode></axiaControlPort></axiaControlPorts>" &
        "<axiaStatusPorts><axiaStatusPort><Port>147</Port><Pin1>pulse1</Pin1><Pin2>static2</Pin2><Pin3>none</Pin3><Pin4>none</Pin4><Pin5>playbackstopped</Pin5></axiaStatusPort></axiaStatusPorts>" &
        "<wsControlPorts><wsControlPort><Port>20</Port><Pin1>none</Pin1><Pin2>none</Pin2><Pin3>none</Pin3><Pin4>none</Pin4><Pin5>none</Pin5>" &
        "<enabled>False</enabled><pingroup>21</pingroup><snakeMode>22</snakeMode><Server>Blade1</Server><Control>static2</Control></wsControlPort></wsControlPorts>" &
        "<wsStatusPorts><wsStatusPort><Port>12</Port><Pin1>none</Pin1><Pin2>none</Pin2><Pin3>none</Pin3><Pin4>none</Pin4><Pin5>none</Pin5>" &
        "<Server>Blade1</Server><StatusObj>playbackstopped</StatusObj></wsStatusPort></wsStatusPorts>"

    ''' <summary>The port lists of the first unit in Settings.xml.</summary>
    Private Shared Function SavedPorts() As String
        Dim saved As New XmlDocument()
        saved.Load(SettingsPath)
        Dim unit = saved.SelectSingleNode("//Cleanstream/EncoderUnit")
        Return String.Concat({"axiaControlPorts", "axiaStatusPorts", "wsControlPorts", "wsStatusPorts"}.Select(Function(n) unit(n).OuterXml))
    End Function

    ' Issue 23 jobs 1 and 4: with the ports of the unit's Settings.xml node, a GPO line from the node
    ' pulses the status port back to the node, and reaches the Ember+ consumers.
    <Fact>
    Public Sub PortsFromSettingsAnswerAGpoLine()
        Using node As New Peer(), rig As New GpioRig(node.Port, ember:=True, ports:=PortsXml), consumer = Peer.ClientOf(CleanStream.EmberPlusPort)
            Assert.True(WaitFor(Function() rig.Svc.AxiaGpioObj.AxiaConnected AndAlso node.Received.Contains("VER") AndAlso rig.Svc.emberplus.ClientList.Count = 1))
            node.Send("GPO 146 Lhhhh" & vbCrLf)
            Assert.True(WaitFor(Function() node.Received.Contains("GPI 147 Hxxxx"), 5000), node.Received)
            Assert.InRange(node.Received.IndexOf("GPI 147 Lxxxx" & vbCrLf), 0, node.Received.IndexOf("GPI 147 Hxxxx"))
            Assert.True(WaitFor(Function() consumer.Received = "CleanStream/Player_1/pulse1=True" & vbLf & "CleanStream/Player_1/pulse1=False" & vbLf, 5000), consumer.Received)
        End Using
    End Sub

    ' Issue 23 job 2: SaveSettings writes the port lists back unchanged, and a service started on
    ' that file loads them again.
    <Fact>
    Public Sub PortListsSurviveSaveAndAStart()
        Dim unitXml As String
        Using node As New Peer(), rig As New GpioRig(node.Port, ports:=PortsXml)
            rig.Svc.SaveSettings()
            Assert.Equal(PortsXml, SavedPorts())
            Dim saved As New XmlDocument()
            saved.Load(SettingsPath)
            unitXml = saved.SelectSingleNode("//Cleanstream/EncoderUnit").OuterXml
        End Using
        Dim restarted As New TestService()
        restarted.StartService()
        Try
            LoadUnits(restarted, unitXml)
            restarted.SaveSettings()
            Assert.Equal(PortsXml, SavedPorts())
        Finally
            restarted.StopService()
        End Try
    End Sub

    ' Issue 23 job 3: a GPO pin mapped to reload reloads the unit from Settings.xml.
    <Fact>
    Public Sub ReloadPinReloadsTheUnit()
        Using node As New Peer(), rig As New GpioRig(node.Port, ports:=PortsXml)
            rig.Svc.SaveSettings()
            Assert.True(WaitFor(Function() rig.Svc.AxiaGpioObj.AxiaConnected AndAlso node.Received.Contains("VER")))
            node.Send("GPO 146 hhhhL" & vbCrLf)
            Assert.True(WaitFor(Function() rig.Svc.EncoderUnits.Count = 1 AndAlso rig.Svc.EncoderUnits(0) IsNot rig.Unit, 15000), "a new unit")
            Dim reloaded = rig.Svc.EncoderUnits(0)
            Assert.Equal("Studio 146 147", reloaded.EncoderUnitName & " " & reloaded.ControlPorts.Single().Port & " " & reloaded.StatusPorts.Single().Port)
        End Using
    End Sub

    ' Issue 27 job 1: a blade's SLIO line drives the unit's Wheatstone control port of that blade
    ' and port: pulse1 pulses the pulse1 status port, static1 (its blade named by guid) sets the
    ' static1 status port to the level; a port that no unit has sends nothing.
    <Fact>
    Public Sub BladeSlioLineDrivesWheatstoneControlPorts()
        Dim guid = "b1ade000-0000-4000-8000-000000000001"
        Dim ports = "<wsControlPorts><wsControlPort><Port>5</Port><Server>Blade1</Server><Control>pulse1</Control></wsControlPort>" &
            "<wsControlPort><Port>7</Port><Server>" & guid & "</Server><Control>static1</Control></wsControlPort></wsControlPorts>" &
            "<wsStatusPorts><wsStatusPort><Port>6</Port><Server>Blade1</Server><StatusObj>pulse1</StatusObj></wsStatusPort>" &
            "<wsStatusPort><Port>8</Port><Server>" & guid & "</Server><StatusObj>static1</StatusObj></wsStatusPort></wsStatusPorts>"
        Using node As New Peer(), blade As New Peer(), rig As New GpioRig(node.Port, blade.Port, ports:=ports)
            Assert.True(WaitFor(Function() rig.Svc.wheatstoneblades.Values.Cast(Of TCPConnection).Single().IsConnected AndAlso blade.ClientCount = 1))
            blade.Send("<SLIO:9|LVL:1>" & vbCrLf & "<SLIO:5|LVL:1>" & vbCrLf)
            Assert.True(WaitFor(Function() blade.Received = "<SLIO:6|LVL:1>" & vbCrLf & "<SLIO:6|LVL:0>" & vbCrLf, 5000), blade.Received)
            blade.Send("<SLIO:7|LVL:1>" & vbCrLf)
            Assert.True(WaitFor(Function() blade.Received.EndsWith("<SLIO:6|LVL:0>" & vbCrLf & "<SLIO:8|LVL:1>" & vbCrLf), 5000), blade.Received)
            blade.Send("<SLIO:7|LVL:0>" & vbCrLf)
            Assert.True(WaitFor(Function() blade.Received.EndsWith("<SLIO:8|LVL:1>" & vbCrLf & "<SLIO:8|LVL:0>" & vbCrLf), 5000), blade.Received)
        End Using
    End Sub

    ' Issue 27 job 2: Axia GPIO connects (and the node's CFG GPO answer saves the settings) only
    ' once the start's unit load has ended.
    <Fact>
    Public Sub AxiaGpioConnectsAfterTheUnitLoad()
        Dim log As New log4net.Appender.MemoryAppender()
        Dim root = CType(log4net.LogManager.GetRepository(), log4net.Repository.Hierarchy.Hierarchy).Root
        root.AddAppender(log)
        Try
            Using node As New Peer(), rig As New GpioRig(node.Port)
                Assert.True(WaitFor(Function() rig.Svc.AxiaGpioObj.AxiaConnected))
                Dim messages = log.GetEvents().Select(Function(e) e.RenderedMessage).ToList()
                Assert.InRange(messages.FindIndex(Function(m) m.Contains("encoder unit(s) loaded")), 0, messages.FindIndex(Function(m) m.StartsWith("Axia GPIO connected")))
            End Using
        Finally
            root.RemoveAppender(log)
        End Try
    End Sub

    Private Shared Function CountOf(s As String, part As String) As Integer
        Return (s.Length - s.Replace(part, "").Length) \ part.Length
    End Function
End Class
