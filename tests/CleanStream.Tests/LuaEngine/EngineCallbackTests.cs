/*
 * Checks that Lua scripts bound to a receiver run for each kind of data callback. A scripted JSON
 * or XML payload is fed through TestReceiver. An Axia LWRP session runs against a local TCP
 * listener and feeds the GPIO getters. OnStart and OnStop run on RunStartUpScript and Dispose.
 * Each script reports through Log, and LuaHarness.Next waits for the line with the expected
 * prefix. Because Next throws away lines with other prefixes, the asserts inside one test also fix
 * the order in which those lines must be logged.
 */
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using LuaEngine;
using Xunit;

namespace CleanStream.Tests.LuaEngineTests
{
    public class EngineCallbackTests
    {
        [Fact]
        public void ScriptsRunOnReceivedDataForEachCallbackKind()
        {
            using (var h = new LuaHarness())
            {
                // TestReceiver.Send raises DataReceived at once, on the test's thread.
                var rx = new TestReceiver();
                h.Engine.AddReceiver(rx);
                // The 41 is the byte length of the JSON sent below, and 123 is its first byte,
                // '{'. The id is rx.Id read after AddReceiver, which the log shows as 1.
                // src['Sender'] comes from the anonymous Object in the event args.
                h.Add("onbytes", "function onbytes(src, id, data, len) Log('bytes:' .. id .. ':' .. len .. ':' .. data[0] .. ':' .. src['Sender']) end", AvailableCallbacks.DataReceivedBytes, rx.Id);
                h.Add("onjson", "function onjson(src, id, json) Log('json:' .. json['title'] .. ':' .. json['artist']['name']) end", AvailableCallbacks.DataReceivedJson, rx.Id);
                h.Add("onxml", "function onxml(src, id, xml) Log('xml:' .. xml['np']['title']) end", AvailableCallbacks.DataReceivedXml, rx.Id);
                // The UTF-8 callback takes the event args first and the receiver last: ev['IP']
                // comes from the args and src['Name'] from the receiver.
                h.Add("onutf8", "function onutf8(ev, id, text, src) Log('utf8:' .. text .. ':' .. ev['IP'] .. ':' .. src['Name']) end", AvailableCallbacks.DataReceivedUtf8, rx.Id);
                string received = null;
                // The engine's own log event carries the channel name and the received text, here
                // "test".
                h.Engine.DataReceivedLogEvent += (s, e) => received = e.DataChannelName + ":" + e.DataReceivedString;

                rx.Send("{\"title\":\"Song\",\"artist\":{\"name\":\"Band\"}}");
                // Bytes, JSON and UTF-8 must be logged in this order, or a later Next never sees
                // its line.
                Assert.Equal("bytes:1:41:123:127.0.0.1", h.Next("bytes:"));
                Assert.Equal("json:Song:Band", h.Next("json:"));
                Assert.Equal("utf8:{\"title\":\"Song\",\"artist\":{\"name\":\"Band\"}}:127.0.0.1:test", h.Next("utf8:"));
                Assert.Equal("test:{\"title\":\"Song\",\"artist\":{\"name\":\"Band\"}}", received);

                rx.Send("<?xml version=\"1.0\"?><np><title>Tune</title></np>");
                Assert.Equal("xml:Tune", h.Next("xml:"));
                // The declaration spans CRLF line breaks and the title holds a character outside
                // the Basic Multilingual Plane. The XML script must still get the full title.
                rx.Send("<?xml version=\"1.0\"\r\nencoding=\"utf-8\"?>\r\n<np><title>Tune \U0001F3B5</title></np>");
                Assert.Equal("xml:Tune \U0001F3B5", h.Next("xml:"));
            }
        }

        [Fact]
        public void AxiaLinesReachScriptsAndGpioReads()
        {
            // The listener stands in for an Axia node on a free loopback port.
            var node = new TcpListener(IPAddress.Loopback, 0);
            node.Start();
            try
            {
                using (var h = new LuaHarness())
                {
                    var axia = new AxiaRxDataChannel("127.0.0.1", ((IPEndPoint)node.LocalEndpoint).Port);
                    h.Engine.AddReceiver(axia);
                    h.Add("onaxia", @"function onaxia(id, list)
                        local r = list[0]
                        Log('axia:' .. r.Command .. ' ' .. r.Port)
                        if r.Command == 'CFG GPO' then
                            local i, o = GetGPI(1), GetGPO(2)
                            Log('gpio:' .. tostring(i[0]) .. tostring(i[1]) .. ' ' .. tostring(o[0]) .. ' ' .. GetCFGGPO(3) .. ' ' .. tostring(GetGPI(9)[1]) .. ' [' .. GetCFGGPO(9) .. ']')
                        end
                    end", AvailableCallbacks.AxiaDataReceived);
                    axia.Connect();
                    // Poll takes microseconds, so this waits up to 5 s for the channel to connect.
                    Assert.True(node.Server.Poll(5000000, SelectMode.SelectRead));
                    using (TcpClient client = node.AcceptTcpClient())
                    {
                        client.ReceiveTimeout = 5000;
                        var reader = new StreamReader(client.GetStream(), Encoding.ASCII);
                        // The channel sends LOGIN first.
                        Assert.Equal("LOGIN", reader.ReadLine());
                        byte[] lines = Encoding.ASCII.GetBytes("VER LWRP:1.0\r\nGPI 1 hlhhh\r\nGPO 2 lhhhh\r\nCFG GPO 3 SRCA:\"239.192.0.3\" NAME:\"x\"\r\n");
                        client.GetStream().Write(lines, 0, lines.Length);

                        // The VER line logs no axia: line, so the first one the script logs is GPI
                        // 1.
                        Assert.Equal("axia:GPI 1", h.Next("axia:"));
                        Assert.Equal("axia:GPO 2", h.Next("axia:"));
                        Assert.Equal("axia:CFG GPO 3", h.Next("axia:"));
                        // GPI 1 "hlhhh" gives true for index 0 ('h') and false for index 1 ('l').
                        // GPO 2 "lhhhh" gives false at index 0. GetCFGGPO(3) returns the SRCA
                        // value. Port 9 was never reported, and gives true at index 1 and an empty
                        // string.
                        Assert.Equal("gpio:truefalse false 239.192.0.3 true []", h.Next("gpio:"));
                    }
                }
            }
            finally
            {
                node.Stop();
            }
        }

        [Fact]
        public void OnStartAndOnStopRun()
        {
            var rx = new TestReceiver();
            // No using block here, because Dispose is the step under test.
            var h = new LuaHarness();
            h.Engine.AddReceiver(rx);
            h.Add("onstart", "function onstart() Log('started') end");
            h.Add("onstop", "function onstop() Log('stopped') end");
            h.Engine.RunStartUpScript();
            Assert.Equal("started", h.Next("started"));
            h.Engine.Dispose();
            Assert.Equal("stopped", h.Next("stopped"));
            // Dispose runs onstop and also disconnects the receivers.
            Assert.True(rx.Disconnected);
        }

        [Fact]
        public void FailingOnStopStillReleasesTheReceivers()
        {
            var rx = new TestReceiver();
            var h = new LuaHarness();
            h.Engine.AddReceiver(rx);
            // An error thrown inside onstop must not stop Dispose from disconnecting the
            // receivers.
            h.Add("onstop", "function onstop() error('no stop') end");
            h.Engine.Dispose();
            Assert.True(rx.Disconnected);
        }
    }
}
