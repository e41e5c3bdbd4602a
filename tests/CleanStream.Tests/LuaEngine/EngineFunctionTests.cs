/*
 * Checks the engine functions that scripts call: metadata and splice calls that reach an
 * IPackager, UDP sends, persistent variables kept in the SQLite-style database file, email events
 * and processor latency lookups. Each test adds one script through LuaHarness and runs it with
 * RunScript. The result is read from a Log line or from the test doubles. Delayed and timed calls
 * finish on other threads, so the metadata test polls the fake packager and compares without
 * regard to order.
 */
using System;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using LuaEngine;
using Xunit;

namespace CleanStream.Tests.LuaEngineTests
{
    public class EngineFunctionTests
    {
        [Fact]
        public void MetadataAndSpliceCallsReachThePackager()
        {
            using (var h = new LuaHarness())
            {
                // The fake's Id is 1, the packager number the script uses.
                var packager = new FakePackager();
                h.Engine.AddPackager(packager);
                // The script calls SetMetadataWithDelay with a delay of 400 and a tag. d2 is
                // cancelled by its tag. Times already past apply at once, and the +600 ms one
                // later. ScheduleSplice's 1500.4 comes out as IN=1500. GetScheduledSplices(2)
                // names no packager and gives "[]".
                h.Add("meta", @"function meta()
                    SetMetadata(1, 'title', 'now')
                    SetMetadataTable(1, { artist = 'table' })
                    SetMetadataWithDelay(1, 'title', 'later', 400, 'd1')
                    SetMetadataWithDelay(1, 'title', 'cancelled', 400, 'd2')
                    CancelSetMetadataWithDelay('d2')
                    SetMetadataByTime(1, 'album', 'timed', DateTime.Now:AddMilliseconds(600))
                    SetMetadataByTime(1, 'genre', 'past', DateTime.Now:AddSeconds(-5))
                    SetMetadataTableByTime(1, { mood = 'past' }, DateTime.Now:AddSeconds(-5))
                    ScheduleSplice(1, 7, 1500.4, 30000)
                    CancelSplice(1, 7)
                    Log('splices:' .. GetScheduledSplices(1) .. GetScheduledSplices(2))
                end");
                Assert.True(h.Engine.RunScript("meta"));
                string splices = h.Next("splices:");
                // The fake's GetMetadata joins every entry recorded so far. The string starting
                // with title=now shows the immediate calls landed before the Log ran.
                Assert.StartsWith("splices:[\"title=now,", splices);
                Assert.EndsWith("\"][]", splices);
                // Waits up to 5 s, 50 × 100 ms, for all eight entries.
                for (int i = 0; i < 50 && packager.Set.Count < 8; i++) Thread.Sleep(100);
                // Delayed and timed ones come later; the cancelled one never does.
                var expected = new[] { "title=now", "artist=table", "SPLICE=ACTION=OUT;ID=7;IN=1500;DURATION=30000;ANNOUNCE=0", "SPLICE=ACTION=CANCEL;ID=7", "title=later", "album=timed", "genre=past", "mood=past" };
                // The extra 300 ms gives a wrongly delivered 'cancelled' entry time to arrive and
                // fail the comparison.
                Thread.Sleep(300);
                // Both sides are sorted, because delayed entries arrive in whatever order their
                // timers fire.
                Assert.Equal(expected.OrderBy(x => x), packager.Set.OrderBy(x => x));
            }
        }

        [Fact]
        public void SendUdpReachesAListener()
        {
            using (var h = new LuaHarness())
            using (var listener = new UdpClient(new IPEndPoint(IPAddress.Loopback, 0)))
            {
                // With the timeout set, Receive throws after 5 s rather than hanging the test.
                listener.Client.ReceiveTimeout = 5000;
                h.Add("udp", "function udp(port) SendUdp(port, '127.0.0.1', 'hello') SendUdpWithDelay(port, '127.0.0.1', 'later', 100) end");
                // The listener's port is passed to the script as the function argument.
                Assert.True(h.Engine.RunScript("udp", ((IPEndPoint)listener.Client.LocalEndPoint).Port));
                IPEndPoint from = null;
                Assert.Equal("hello", Encoding.UTF8.GetString(listener.Receive(ref from)));
                Assert.Equal("later", Encoding.UTF8.GetString(listener.Receive(ref from)));
            }
        }

        [Fact]
        public void PersistentVariablesLiveInTheDatabaseFile()
        {
            using (var h = new LuaHarness())
            {
                // LoadOrCreate with a value creates the variable, and without one reads it. Update
                // creates 'fresh' as well as changing 'count'. A deleted variable reads back as
                // nil.
                h.Add("pv", @"function pv()
                    LoadOrCreatePersistantVariable('count', 1)
                    UpdatePersistantVariable('count', '2')
                    UpdatePersistantVariable('fresh', 'new')
                    LoadOrCreatePersistantVariable('gone', 'x')
                    DeletePersistantVariable('gone')
                    Log('pv:' .. LoadOrCreatePersistantVariable('count') .. ':' .. tostring(LoadOrCreatePersistantVariable('gone')))
                end");
                Assert.True(h.Engine.RunScript("pv"));
                Assert.Equal("pv:2:nil", h.Next("pv:"));

                // A second engine on the same file sees only count and fresh, so the values live
                // in the database file and 'gone' was removed from it.
                var again = new Engine { databaseFilePath = h.DbPath };
                Assert.Equal(new[] { "count=2", "fresh=new" }, again.GetAllCurrentVariables().OrderBy(v => v.Name).Select(v => v.Name + "=" + v.Value));
                again.Dispose();
            }
        }

        [Fact]
        public void LogEmailAndLatencyServeScripts()
        {
            using (var h = new LuaHarness())
            {
                EmailEventArgs mail = null;
                h.Engine.EmailEvent += (s, e) => mail = e;
                // FakeDevice is named unit1 and reports 96. An unknown name gives 0.
                h.Engine.AddEncoder(new FakeDevice());
                h.Add("misc", "function misc() Email('Subject', 'Body', 'ops@example.org') Log('latency:' .. GetProcessorLatency('unit1') .. ':' .. GetProcessorLatencyMs('unit1') .. ':' .. GetProcessorLatency('none')) end");
                Assert.True(h.Engine.RunScript("misc"));
                // GetProcessorLatencyMs turns the device's 96 into 2.
                Assert.Equal("latency:96:2:0", h.Next("latency:"));
                Assert.Equal("Subject|Body|ops@example.org", mail.Subject + "|" + mail.MessageBody + "|" + mail.ToAddress);
            }
        }
    }
}
