/*
 * Checks that each receiver type turns incoming data into a run of the Lua script bound to its Id:
 * UDP, TCP server, TCP client, file watcher, timer and the Zetta client. Local sockets and a temp
 * folder stand in for the real sources. The shared OnText script logs src['Type'] and the text, so
 * each assert shows which receiver delivered it. Client-style receivers are checked in order: they
 * connect, send their opening lines, and then the test side writes data back.
 */
using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using LuaEngine;
using Xunit;

namespace CleanStream.Tests.LuaEngineTests
{
    public class ReceiverTests
    {
        /// <summary>
        /// src['Type'] is the receiver's type name: udp, tcpServer, tcpClient or fileWatcher.
        /// </summary>
        const string OnText = "function ontext(ev, id, text, src) Log('got:' .. src['Type'] .. ':' .. text) end";

        static byte[] Bytes(string s) => Encoding.UTF8.GetBytes(s);

        [Fact]
        public void UdpDatagramRunsScript()
        {
            using (var h = new LuaHarness())
            {
                // Built with port 0. The datagram goes to rx.Port, read after Connect.
                var rx = new UdpRxDataChannel(0);
                h.Engine.AddReceiver(rx);
                h.Add("ontext", OnText, receiver: rx.Id);
                rx.Connect();
                using (var udp = new UdpClient())
                {
                    // 6 is the UTF-8 byte length of "Song A".
                    udp.Send(Bytes("Song A"), 6, "127.0.0.1", rx.Port);
                }
                Assert.Equal("got:udp:Song A", h.Next("got:"));
            }
        }

        [Fact]
        public void TcpServerDataRunsScript()
        {
            using (var h = new LuaHarness())
            {
                var rx = new TcpRxServerDataChannel(0);
                h.Engine.AddReceiver(rx);
                h.Add("ontext", OnText, receiver: rx.Id);
                rx.Connect();
                using (var client = new TcpClient("127.0.0.1", rx.Port))
                {
                    client.GetStream().Write(Bytes("Song B"), 0, 6);
                    // Asserts while the client is still open, so the data arrives without the
                    // connection closing first.
                    Assert.Equal("got:tcpServer:Song B", h.Next("got:"));
                }
            }
        }

        [Fact]
        public void TcpClientSendsInitAndKeepAliveAndRunsScriptOnData()
        {
            var server = new TcpListener(IPAddress.Loopback, 0);
            server.Start();
            try
            {
                using (var h = new LuaHarness())
                {
                    // InitMsg is sent once on connect. KeepAliveMsg is then sent every 100 ms.
                    var rx = new TcpRxClientDataChannel("127.0.0.1", ((IPEndPoint)server.LocalEndpoint).Port) { InitMsg = "HELLO\r\n", KeepAliveEnabled = true, KeepAliveMsg = "PING\r\n", KeepAliveInterval = 100 };
                    h.Engine.AddReceiver(rx);
                    h.Add("ontext", OnText, receiver: rx.Id);
                    rx.Connect();
                    // Poll takes microseconds, so this waits up to 5 s for the channel to connect.
                    Assert.True(server.Server.Poll(5000000, SelectMode.SelectRead));
                    using (TcpClient client = server.AcceptTcpClient())
                    {
                        client.ReceiveTimeout = 5000;
                        var reader = new StreamReader(client.GetStream(), Encoding.UTF8);
                        // The init message must be the first line, ahead of any keep-alive.
                        Assert.Equal("HELLO", reader.ReadLine());
                        Assert.Equal("PING", reader.ReadLine());
                        client.GetStream().Write(Bytes("Song C"), 0, 6);
                        Assert.Equal("got:tcpClient:Song C", h.Next("got:"));
                    }
                }
            }
            finally
            {
                server.Stop();
            }
        }

        [Fact]
        public void FileWatcherRunsScriptOnMatchingFileOnly()
        {
            string dir = Path.Combine(Path.GetTempPath(), "watch-" + Guid.NewGuid());
            Directory.CreateDirectory(dir);
            try
            {
                using (var h = new LuaHarness())
                {
                    var rx = new FileWatcherDataChannel(dir, "*.txt");
                    h.Engine.AddReceiver(rx);
                    h.Add("ontext", OnText, receiver: rx.Id);
                    rx.Connect();
                    // The .xml file is written first. If the watcher fired for it, Next would
                    // return "Not this" and the assert would fail.
                    File.WriteAllText(Path.Combine(dir, "other.xml"), "Not this");
                    File.WriteAllText(Path.Combine(dir, "nowplaying.txt"), "Song D");
                    Assert.Equal("got:fileWatcher:Song D", h.Next("got:"));
                }
            }
            finally
            {
                Directory.Delete(dir, true);
            }
        }

        [Fact]
        public void EventTimerRunsScriptEachInterval()
        {
            using (var h = new LuaHarness())
            {
                // Ticks every 100 ms.
                var timer = new LuaTimer("tick", TimeSpan.FromMilliseconds(100));
                h.Engine.AddReceiver(timer);
                // Timer scripts use the Axia callback's (id, list) signature.
                h.Add("ontick", "function ontick(id, list) Log('tick:' .. id) end", AvailableCallbacks.AxiaDataReceived, timer.Id);
                // Left at receiver -1, so this script runs for the timer too.
                h.Add("ontext", "function ontext(ev, id, text) Log('text:' .. tostring(text ~= nil)) end");
                timer.Connect();
                Assert.Equal("tick:" + timer.Id, h.Next("tick:"));
                Assert.Equal("tick:" + timer.Id, h.Next("tick:"));
                // The UTF-8 script bound to all receivers runs once a tick, as a UTF-8 script.
                Assert.Equal("text:true", h.Next("text:"));
                Assert.Equal("text:true", h.Next("text:"));
            }
        }

        [Fact]
        public void ZettaEventsOfChosenSitesRunScript()
        {
            var host = new TcpListener(IPAddress.Loopback, 0);
            host.Start();
            try
            {
                using (var h = new LuaHarness())
                {
                    // Queue changes are ignored, and only site 1 (FM) is chosen.
                    var rx = new ZettaClientDataChannel("127.0.0.1", ((IPEndPoint)host.LocalEndpoint).Port, "user", "pw") { ignoreQueueChanges = true };
                    rx.myzettasites.Add(new ZettaSite { Id = 1, Name = "FM" });
                    h.Engine.AddReceiver(rx);
                    h.Add("ontext", "function ontext(ev, id, text, src) Log('got:' .. ev['Source'] .. ':' .. text) end", receiver: rx.Id);
                    rx.Connect();
                    Assert.True(host.Server.Poll(5000000, SelectMode.SelectRead));
                    using (TcpClient client = host.AcceptTcpClient())
                    {
                        client.ReceiveTimeout = 5000;
                        var reader = new StreamReader(client.GetStream(), Encoding.UTF8);
                        // The channel's first line is its login JSON.
                        Assert.Equal("{\"Type\":\"Login\",\"Username\":\"user\",\"Password\":\"pw\"}", reader.ReadLine());
                        // The fake host accepts the login with two sites, then sends a queue
                        // change on site 1, an on-air asset on site 2 and an on-air asset on site
                        // 1. Only the last one matches both rules.
                        byte[] lines = Bytes("{\"Type\":\"Login\",\"Success\":true,\"Sites\":[{\"Id\":1,\"Name\":\"FM\"},{\"Id\":2,\"Name\":\"AM\"}]}\n" +
                            "{\"Type\":\"QueueChanged\",\"SiteId\":1}\n{\"Type\":\"AssetOnAir\",\"SiteId\":2,\"Title\":\"x\"}\n{\"Type\":\"AssetOnAir\",\"SiteId\":1,\"Title\":\"Song E\"}\n");
                        client.GetStream().Write(lines, 0, lines.Length);
                        // ev['Source'] carries the site name. A line from either earlier event
                        // would come back first and fail this assert.
                        Assert.Equal("got:FM:{\"Type\":\"AssetOnAir\",\"SiteId\":1,\"Title\":\"Song E\"}", h.Next("got:"));
                    }
                }
            }
            finally
            {
                host.Stop();
            }
        }
    }
}
