/*
 * Test doubles for the Lua engine tests. TestReceiver raises DataReceived on demand and records
 * Disconnect. FakePackager records each metadata key=value it is given. FakeDevice reports a fixed
 * latency. LuaHarness builds an Engine on a fresh temp database and queues every LuaDebugMessage,
 * so tests can wait for a script's Log line. Disposing the harness disposes the engine, then
 * deletes the database file.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Text;
using CleanStreamPrototypes;
using LuaEngine;

namespace CleanStream.Tests.LuaEngineTests
{
    /// <summary>A receiver the test feeds by hand.</summary>
    class TestReceiver : IDataChannelReceive
    {
        public string Name { get; set; } = "test";
        public bool IsConnected => true;
        /// <summary>
        /// Set by Disconnect, so tests can see that Dispose released the receiver.
        /// </summary>
        public bool Disconnected;
        public void Connect() { }
        public void Disconnect() { Disconnected = true; }
        public int Port { get; set; } = 5000;
        public string Type => "test";
        /// <summary>
        /// Starts at -1. Tests read Id after AddReceiver when binding scripts.
        /// </summary>
        public int Id { get; set; } = -1;
        public bool LoggingEnabled { get; set; }
        public event EventHandler<DataReceivedEventArgs> DataReceived;

        public void Send(string text)
        {
            byte[] data = Encoding.UTF8.GetBytes(text);
            // IP, Port and Object are fixed. Scripts read Sender from Object as src['Sender'].
            DataReceived?.Invoke(this, new DataReceivedEventArgs { Data = data, Length = data.Length, IP = "127.0.0.1", Port = 6000, Source = "test", Object = new { Sender = "127.0.0.1" } });
        }
    }

    /// <summary>Records what the engine sets.</summary>
    class FakePackager : IPackager
    {
        /// <summary>
        /// A concurrent queue, because delayed and timed sets arrive from other threads.
        /// </summary>
        public ConcurrentQueue<string> Set = new ConcurrentQueue<string>();
        public int Id => 1;
        public string Name => "fake";
        public bool Enabled { get; set; } = true;
        public void Play() { }
        public void Stop() { }
        public void SetMetadata(string key, string value) { Set.Enqueue(key + "=" + value); }
        /// <summary>
        /// A table becomes one entry per key.
        /// </summary>
        public void SetMetadata(Dictionary<string, string> metadata) { foreach (var kv in metadata) SetMetadata(kv.Key, kv.Value); }
        /// <summary>
        /// The key is ignored. Every entry so far is returned as one bracketed, comma-joined
        /// string.
        /// </summary>
        public string GetMetadata(string key) { return "[\"" + string.Join(",", Set) + "\"]"; }
    }

    class FakeDevice : IAudioDevice
    {
        public int Id => 3;
        public string Name => "unit1";
        public int GetProcessorLatency() { return 96; }
        public void AddSamples(byte[] buffer, int count) { }
        public NAudio.Wave.IWaveProvider GetOutput() { return null; }
        public void UpdateAxiaPorts() { }
        public void DeleteGPOPort(int port) { }
    }

    /// <summary>An engine with a temporary database that collects what scripts Log.</summary>
    class LuaHarness : IDisposable
    {
        public readonly Engine Engine;
        /// <summary>
        /// Filled from LuaDebugMessage on whatever thread the engine logs from. Next takes lines
        /// from it.
        /// </summary>
        public readonly BlockingCollection<string> Logged = new BlockingCollection<string>();
        /// <summary>
        /// Each harness gets its own database file, named with a fresh GUID.
        /// </summary>
        public readonly string DbPath = Path.Combine(Path.GetTempPath(), "lua-" + Guid.NewGuid() + ".db");

        public LuaHarness()
        {
            // The logger is set before the Engine is constructed.
            Engine.Logger = log4net.LogManager.GetLogger(typeof(LuaHarness));
            Engine = new Engine("System") { databaseFilePath = DbPath };
            Engine.LuaDebugMessage += (s, m) => Logged.Add(m?.ToString());
        }

        /// <summary>
        /// By default a script is a UTF-8 callback with receiver -1. The receiver tests show a -1
        /// script runs for every receiver.
        /// </summary>
        public void Add(string function, string script, AvailableCallbacks callback = AvailableCallbacks.DataReceivedUtf8, int receiver = -1)
        {
            Engine.AddScript(new ScriptState { Name = function, FunctionName = function, Script = script, Callback = callback, DataReceiverId = receiver });
        }

        /// <summary>The next logged line starting with prefix, within 5 s.</summary>
        public string Next(string prefix)
        {
            // Each TryTake waits up to 5 s. Lines with another prefix are taken and thrown away,
            // so skipped lines can stretch the total wait. Returns null if no line comes within 5
            // s.
            while (Logged.TryTake(out string line, 5000))
            {
                if (line.StartsWith(prefix)) return line;
            }
            return null;
        }

        public void Dispose()
        {
            Engine.Dispose();
            File.Delete(DbPath);
        }
    }
}
