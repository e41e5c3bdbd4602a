/*
 * Runs user Lua scripts in one shared NLua interpreter against messages from data-channel
 * receivers, and gives those scripts a set of engine methods as Lua globals. The constructor
 * builds the interpreter, imports CLR namespaces, turns import off and registers the bridge
 * methods. AddScript runs each script's code into the shared state and records it by Id.
 * AddReceiver subscribes Rx_DataReceived, which holds a lock on the Lua state and calls each
 * matching enabled script with the payload as raw bytes, JSON, XML records, UTF-8 text or Axia
 * objects. Scripts call back to set packager metadata now or through one-shot timers kept by
 * identifier in activeTimers, send splice commands and UDP packets, read GPIO state from the
 * single Axia receiver, and keep variables in a LiteDB file. Dispose runs onstop, disconnects
 * receivers, disposes pending timers and only then disposes the Lua state.
 */
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using Newtonsoft.Json;
using NLua;
using Newtonsoft.Json.Serialization;

using System.Text;
using System.Xml;
using log4net;
using CleanStreamPrototypes;
using System.Security.Cryptography.X509Certificates;
using System.Text.RegularExpressions;
using System.Threading;
using LiteDB;
using System.Net.Sockets;
using System.Net;
using System.Globalization;

namespace LuaEngine
{
    public class Engine : IDisposable
    {
        #region members
        /// <summary>
        /// Receivers keyed by Id. AddReceiver assigns an Id when it is -1 and rejects duplicates.
        /// The GPIO getters search this map for the first AxiaRxDataChannel.
        /// </summary>
        private Dictionary<int, IDataChannelReceive> dataChannelReceives = new Dictionary<int, IDataChannelReceive>();
        /// <summary>
        /// Encoders keyed by device Id. AddEncoder overwrites an entry with the same Id, and
        /// GetProcessorLatency searches these values by Name rather than by Id.
        /// </summary>
        private Dictionary<int, IAudioDevice> encoders = new Dictionary<int, IAudioDevice>();
        /// <summary>
        /// Packagers keyed by Id. Every metadata and splice call looks its target up here at the
        /// moment it runs, so a packager replaced or removed after a delay was scheduled changes
        /// where the delayed update goes.
        /// </summary>
        private Dictionary<int, IPackager> packagers = new Dictionary<int, IPackager>();
        /// <summary>
        /// Script records keyed by Id. AddScript keeps FunctionName unique using case-sensitive
        /// equality, while RunScript, startup and shutdown match names ignoring case.
        /// </summary>
        private Dictionary<int, ScriptState> scripts = new Dictionary<int, ScriptState>();
        /// <summary>
        /// One interpreter holds the globals of every script, so a global defined by one script can
        /// be overwritten by another. Methods that enter Lua from a data or control path lock on
        /// this object.
        /// </summary>
        private readonly Lua state;
        /// <summary>
        /// Pending delayed actions keyed by identifier. Metadata, table and UDP delays share this
        /// one map, so a metadata delay and a UDP delay given the same identifier replace each
        /// other. When a timer fires, its immediate method must remove its own entry first. If the
        /// entry is gone, the action is dropped, and that is how cancellation and replacement work.
        /// </summary>
        private ConcurrentDictionary<string, Timer> activeTimers = new ConcurrentDictionary<string, Timer>();
        /// <summary>
        /// Pause between the up to three TryRemove attempts used when a timer entry is removed.
        /// </summary>
        private static int concurrentDictionaryWaitMs = 15;
        #endregion
        #region definitions
        /// <summary>
        /// Static, so it is shared by every Engine. RunStartUpScript and RunScript call it without
        /// a null check, so it must be set before they log. Everywhere else it is used with ?.
        /// </summary>
        public static ILog Logger { get; set; }
        /// <summary>
        /// Raised under the state lock for each received message, before any script runs. It
        /// carries the whole e.Data array decoded as UTF-8 together with the receiver's Id and
        /// Name.
        /// </summary>
        public event EventHandler<LiveLogEventArgs> DataReceivedLogEvent;
        /// <summary>
        /// Email only raises this event. Nothing is sent here unless a subscriber does the sending.
        /// </summary>
        public event EventHandler<EmailEventArgs> EmailEvent;
        /// <summary>
        /// Raised by Log with the same message it writes to Logger, so a UI can show script output
        /// live.
        /// </summary>
        public event EventHandler<object> LuaDebugMessage;
        #endregion

        /// <summary>
        /// Libraries are extra CLR namespaces made importable before import is turned off. Each
        /// name is placed inside a Lua string literal and run.
        /// </summary>
        public Engine(params string[] Libraries)
        {
            state = new Lua(true);
            // Strings crossing between .NET and Lua are converted as UTF-8, which matches how
            // payloads are decoded in Rx_DataReceived.
            state.State.Encoding = System.Text.Encoding.UTF8;
            // Enables NLua's import function, which the next DoString calls rely on.
            state.LoadCLRPackage();

            // This must run before import is replaced below, or the LuaEngine types will not
            // be reachable from scripts.
            state.DoString("import ('LuaEngine')", "chunk");

            // Libraries is null only when a caller passes null explicitly. An empty call gives an
            // empty array and the loop simply does nothing.
            if (Libraries != null)
            {
                foreach (string library in Libraries)
                {
                    state.DoString($"import ('{library}')", "chunk");
                }
            }
            // From here on import is a no-op, so script chunks loaded later by AddScript cannot
            // import further namespaces. It must stay after all the import calls above.
            state.DoString("import = function () end", "chunk");


            // Each registration creates a Lua global of the same name bound to this instance.
            // GetMethod looks the method up by exact name, so renaming a public method or adding
            // an overload of it makes this line fail at construction.
            state.RegisterFunction("SetMetadata", this, typeof(Engine).GetMethod("SetMetadata"));
            state.RegisterFunction("SetMetadataTable", this, typeof(Engine).GetMethod("SetMetadataTable"));
            state.RegisterFunction("SetMetadataWithDelay", this, typeof(Engine).GetMethod("SetMetadataWithDelay"));
            state.RegisterFunction("SetMetadataByTime", this, typeof(Engine).GetMethod("SetMetadataByTime"));
            state.RegisterFunction("SetMetadataTableWithDelay", this, typeof(Engine).GetMethod("SetMetadataTableWithDelay"));
            state.RegisterFunction("SetMetadataTableByTime", this, typeof(Engine).GetMethod("SetMetadataTableByTime"));
            state.RegisterFunction("CancelSetMetadataWithDelay", this, typeof(Engine).GetMethod("CancelSetMetadataWithDelay"));
            // Splice functions exposed to scripts. They all end in SendSplice, which writes a
            // SPLICE metadata key on the packager.
            state.RegisterFunction("ScheduleSplice", this, typeof(Engine).GetMethod("ScheduleSplice"));
            state.RegisterFunction("ScheduleSpliceAt", this, typeof(Engine).GetMethod("ScheduleSpliceAt"));
            state.RegisterFunction("ScheduleSpliceAtEpoch", this, typeof(Engine).GetMethod("ScheduleSpliceAtEpoch"));
            state.RegisterFunction("CancelSplice", this, typeof(Engine).GetMethod("CancelSplice"));
            state.RegisterFunction("GetScheduledSplices", this, typeof(Engine).GetMethod("GetScheduledSplices"));
            // GPIO getters. They read from the first AxiaRxDataChannel and return defaults when
            // there is none.
            state.RegisterFunction("GetGPI", this, typeof(Engine).GetMethod("GetGPI"));
            state.RegisterFunction("GetGPO", this, typeof(Engine).GetMethod("GetGPO"));
            state.RegisterFunction("GetCFGGPO", this, typeof(Engine).GetMethod("GetCFGGPO"));
            state.RegisterFunction("Log", this, typeof(Engine).GetMethod("Log"));
            state.RegisterFunction("Email", this, typeof(Engine).GetMethod("Email"));
            // Persistent variable functions. Each call opens and closes the LiteDB file at
            // databaseFilePath.
            state.RegisterFunction("LoadOrCreatePersistantVariable", this, typeof(Engine).GetMethod("LoadOrCreatePersistantVariable"));
            state.RegisterFunction("UpdatePersistantVariable", this, typeof(Engine).GetMethod("UpdatePersistantVariable"));
            state.RegisterFunction("DeletePersistantVariable", this, typeof(Engine).GetMethod("DeletePersistantVariable"));
            state.RegisterFunction("GetProcessorLatency", this, typeof(Engine).GetMethod("GetProcessorLatency"));
            state.RegisterFunction("GetProcessorLatencyMs", this, typeof(Engine).GetMethod("GetProcessorLatencyMs"));
            // The RDS functions are registered so scripts that call them run without error, even
            // though the methods have empty bodies.
            state.RegisterFunction("SetRdsPs", this, typeof(Engine).GetMethod("SetRdsPs"));
            state.RegisterFunction("SetRdsRt", this, typeof(Engine).GetMethod("SetRdsRt"));
            state.RegisterFunction("SetRdsTa", this, typeof(Engine).GetMethod("SetRdsTa"));
            // CancelSendUdpWithDelay is not registered, so scripts cannot reach it. A script can
            // still drop a pending UDP send with CancelSetMetadataWithDelay, because both work on
            // the same activeTimers map.
            state.RegisterFunction("SendUdp", this, typeof(Engine).GetMethod("SendUdp"));
            state.RegisterFunction("SendUdpWithDelay", this, typeof(Engine).GetMethod("SendUdpWithDelay"));
        }

        /// <summary>
        /// Will call the onstart function of a lua script if present
        /// </summary>
        public void RunStartUpScript()
        {
            lock (state)
            {
                // onstart runs only when an enabled script record has FunctionName onstart,
                // ignoring case. The Lua global looked up next is the lowercase name exactly.
                if (scripts.Values.Where(s => s.Enabled && s.FunctionName.Equals("onstart", StringComparison.OrdinalIgnoreCase)).Any())
                {
                    using (LuaFunction function = state.GetFunction("onstart"))
                    {
                        if (function != null)
                        {
                            // Called with three empty strings in the positions where data
                            // callbacks receive their arguments. A Lua error propagates to the
                            // caller.
                            function.Call("", "", "");
                        }
                        else
                        {
                            // The record exists but no Lua global named onstart was defined when
                            // its chunk ran.
                            Logger.Info("Startup function not found.");
                        }
                    }
                }
                else
                {
                    Logger.Info("No startup scripts enabled or found.");
                }
            }
        }
        /// <summary>
        /// Will call the onstop function of a lua script if present
        /// </summary>
        public void RunShutdown()
        {
            // Like startup, this holds the state lock, so it cannot overlap with a data callback
            // that is still running.
            lock (state)
            if (scripts.Values.Where(s => s.Enabled && s.FunctionName.Equals("onstop", StringComparison.OrdinalIgnoreCase)).Any())
            {
                // Same lookup as startup, using the literal lowercase name onstop.
                using (LuaFunction function = state.GetFunction("onstop"))
                {
                    if (function != null)
                    {
                        // Lua errors propagate out. Dispose catches and logs them.
                        function.Call("", "", "");
                    }
                    else
                    {
                        // Written to the console, not to Logger.
                        Console.WriteLine("Shutdown function not found.");
                    }
                }
            }
            else
            {
                Console.WriteLine("No onstop scripts enabled or found.");
            }
        }
        /// <summary>
        /// Detaches nothing from events. Receivers and timers stay in their maps after being
        /// disconnected and disposed.
        /// </summary>
        public void Dispose()
        {
            // Runs the shutdown script first, while receivers are still connected and the Lua
            // state still exists. Disposing the state earlier would leave onstop with nothing to
            // run in. A failing onstop is logged and the release goes on.
            try
            {
                // Any exception from onstop, including a Lua error, is caught below so the rest of
                // the release still runs.
                RunShutdown();
            }
            catch (Exception ex)
            {
                // Log goes through Logger?. and LuaDebugMessage, so it does not throw when no
                // logger is set.
                Log("[LuaEngine] - Exception occured while executing onstop: " + ex.ToString());
            }

            // Receivers stay subscribed to Rx_DataReceived. Disconnect is relied on to stop
            // further messages.
            foreach (IDataChannelReceive receiver in dataChannelReceives.Values)
            {

                // The ?. tolerates a null entry in the map.
                receiver?.Disconnect();
            }

            // Disposing a System.Threading.Timer stops future firings but does not wait for a
            // callback that is already running.
            foreach (System.Threading.Timer timer in activeTimers.Values)
            {
                timer?.Dispose();
            }

            // The Lua state is disposed last because the steps above may still call into it, and
            // under the lock, so that no callback is still running in it.
            lock (state)
                state?.Dispose();
        }
        #region public methods
        /// <summary>
        /// Opens the database file for this call only. Returns every record whose DeletedAt is
        /// null, so soft-deleted variables are left out.
        /// </summary>
        public List<PersistantVariable> GetAllCurrentVariables()
        {
            using (var db = new LiteDatabase(databaseFilePath))
            {
                var variables = db.GetCollection<PersistantVariable>("persistantVariables");
                // DeletedAt marks soft deletion. DeletePersistantVariable sets it instead of
                // removing the row.
                return variables.Find(v => v.DeletedAt == null).ToList();
            }
        }
        /// <summary>
        /// An Id of -1 asks the engine to assign one. Any other Id is kept as given and checked for
        /// collisions.
        /// </summary>
        public void AddScript(ScriptState script)
        {
            if (script.Id == -1)
            {
                // The next Id is the highest in use plus one. For example, with Ids 1, 2 and 5 the
                // new script gets 6. Gaps are never refilled.
                script.Id = GetNextScriptId();
            }

            if (scripts.ContainsKey(script.Id))
            {
                throw new ArgumentException("Script with that Id already added");
            }
            // Scripts are called by function name, so two records with one name would share a
            // single Lua global. This check uses case-sensitive equality.
            if (scripts.Values.Any(s => s.FunctionName == script.FunctionName))
            {
                throw new ArgumentException("Non-unique function name submitted for script");
            }
            // Runs the script text in the shared state, which is expected to define the global
            // named by FunctionName. If this throws, the record is not stored, but assignments the
            // chunk made before a runtime error remain in the state.
            state.DoString(script.Script, "chunk");
            scripts[script.Id] = script;
        }
        /// <summary>
        /// An unknown Id is ignored.
        /// </summary>
        public void RemoveScript(int id)
        {
            if (!scripts.ContainsKey(id))
            {
                return;
            }
            var script = scripts[id];
            // Rebinds the function name to an empty Lua function instead of nil, so a later lookup
            // of that name still finds something callable. Other globals the chunk defined remain
            // in the state.
            state.DoString($"{script.FunctionName} = function () end", "chunk");
            scripts.Remove(id);
        }
        public void AddReceiver(IDataChannelReceive rx)
        {
            if (rx.Id == -1)
            {
                // Same scheme as script Ids. Receivers with Ids 3 and 7 make the next one 8.
                rx.Id = GetNextDatachannelId();
            }

            if (dataChannelReceives.ContainsKey(rx.Id))
            {
                throw new ArgumentException("DataChannelReceive with that Id already added");
            }

            // The check compares exact types, so only AxiaRxDataChannel itself counts, not
            // subclasses. The GPIO getters depend on there being at most one.
            if (rx.GetType() == typeof(AxiaRxDataChannel))
            {
                if (dataChannelReceives.Values.Any(receiver => receiver.GetType() == typeof(AxiaRxDataChannel)))
                {
                    throw new ArgumentException("Lua Engine currently only supports 1 Axia device");
                }
            }

            // Stored before subscribing, so the receiver can be found by Id by the time its first
            // event is handled.
            dataChannelReceives[rx.Id] = rx;
            rx.DataReceived += Rx_DataReceived;
        }

        /// <summary>
        /// Returns 1 when empty, otherwise the highest Id plus one. Ids below the maximum are not
        /// reused.
        /// </summary>
        public int GetNextDatachannelId()
        {
            if (dataChannelReceives.Count() <= 0)
            {
                return 1;
            }
            else
            {
                return dataChannelReceives.Keys.Max() + 1;
            }
        }

        /// <summary>
        /// Same rule as GetNextDatachannelId, applied to script Ids.
        /// </summary>
        private int GetNextScriptId()
        {
            if (scripts.Count() <= 0)
            {
                return 1;
            }
            else
            {
                return scripts.Keys.Max() + 1;
            }
        }

        /// <summary>
        /// Returns a new list each call. Changing the list does not change the engine's map.
        /// </summary>
        public List<IDataChannelReceive> GetDataChannels()
        {
            return dataChannelReceives.Values.ToList();
        }
        public List<ScriptState> GetScripts()
        {
            return scripts.Values.ToList();
        }
        /// <summary>
        /// Same contents as GetDataChannels.
        /// </summary>
        public List<IDataChannelReceive> GetReceivers()
        {
            return dataChannelReceives.Values.ToList();
        }
        public List<IPackager> GetPackagers()
        {
            return packagers.Values.ToList();
        }

        /// <summary>
        /// Matches by Id only, so it removes whatever receiver is stored under rx.Id. It
        /// unsubscribes the handler but does not Disconnect the receiver.
        /// </summary>
        public void RemoveReceiver(IDataChannelReceive rx)
        {
            if (dataChannelReceives.ContainsKey(rx.Id))
            {
                dataChannelReceives[rx.Id].DataReceived -= Rx_DataReceived;
                dataChannelReceives.Remove(rx.Id);
            }
        }

        /// <summary>
        /// Adds Packager for lua control. 
        /// </summary>
        /// <param name="packager"></param>
        public void AddPackager(IPackager packager)
        {
            // Overwrites any packager already stored with the same Id, and the earlier one is no
            // longer reachable from scripts.
            packagers[packager.Id] = packager;
        }
        /// <summary>
        /// Adds Encoder for lua control. 
        /// </summary>
        /// <param name="encoder"></param>
        public void AddEncoder(IAudioDevice encoder)
        {
            // Overwrites any encoder with the same Id. Lookups from scripts go by Name.
            encoders[encoder.Id] = encoder;
        }
        /// <summary>
        /// Removes a packager added with AddPackager, unless another one has since taken its Id.
        /// </summary>
        public void RemovePackager(IPackager packager)
        {
            // An Id that is not in the map is a no-op.
            if (packagers.TryGetValue(packager.Id, out IPackager known) && ReferenceEquals(known, packager))
                packagers.Remove(packager.Id);
        }
        /// <summary>
        /// Removes an encoder added with AddEncoder, unless another one has since taken its Id.
        /// </summary>
        public void RemoveEncoder(IAudioDevice encoder)
        {
            if (encoders.TryGetValue(encoder.Id, out IAudioDevice known) && ReferenceEquals(known, encoder))
                encoders.Remove(encoder.Id);
        }

        /// <summary>
        /// Lets a source that was never added with AddReceiver feed the same dispatch. The sender
        /// must implement IDataChannelReceive, because the handler casts it.
        /// </summary>
        public void External_DataReceived(object sender, DataReceivedEventArgs e)
        {
            Rx_DataReceived(sender, e);
        }

        /// <summary>
        /// script is a Lua function name, and arguments are passed to it positionally. Returns true
        /// only when an enabled record matches the name, ignoring case, and the global exists.
        /// </summary>
        public bool RunScript(string script, params object[] arguments)
        {

            lock (state)
            {
                if (!scripts.Values.Where(s => s.Enabled && s.FunctionName.Equals(script, StringComparison.OrdinalIgnoreCase)).Any())
                {
                    Logger.Info("[LuaEngine] - No startup scripts enabled or found.");
                    return false;
                }

                // The Lua global is looked up by the exact string given, not by the record's
                // casing.
                using (LuaFunction function = state.GetFunction(script))
                {
                    if (function != null)
                    {
                        // A Lua error propagates to the caller as an exception. The lock is
                        // released as the block is left.
                        function.Call(arguments);
                        return true;
                    }
                    else
                    {
                        Logger.Info("[LuaEngine] - Startup function not found.");
                        return false;
                    }

                }
            }
        }
        #endregion
        #region private methods
        /// <summary>
        /// Handles one message under the state lock, so messages from different receivers never run
        /// scripts concurrently. The order is the live log event, then bytes, JSON, XML, UTF-8,
        /// Axia and event-timer scripts. Each script call has its own try/catch, so one failing
        /// script is logged and the others still run.
        /// </summary>
        private void Rx_DataReceived(object sender, DataReceivedEventArgs e)
        {
            lock (state)
            {
                // Log the received data
                DataReceivedLogEvent?.Invoke(sender, new LiveLogEventArgs
                {
                    DataReceivedString = Encoding.UTF8.GetString(e.Data),
                    DataChannelId = ((IDataChannelReceive)sender).Id,
                    DataChannelName = ((IDataChannelReceive)sender).Name,
                    Source = e.Source
                });


                // A sender that does not implement IDataChannelReceive throws InvalidCastException
                // here, before any script runs.
                IDataChannelReceive source = (IDataChannelReceive)sender;

                // A DataReceiverId of -1 binds a script to every receiver. The query is lazy and
                // is evaluated when the loop starts.
                var bytesScripts = scripts.Values.Where(s => s.Enabled &&
                                                                (s.DataReceiverId.Equals(-1) || s.DataReceiverId.Equals(source.Id)) &&
                                                                s.Callback == AvailableCallbacks.DataReceivedBytes);

                // Process 'DataReceivedBytes' scripts
                foreach (var script in bytesScripts)
                {
                    // Per-record lock. Every dispatch path already holds the state lock, so this
                    // only matters to code that locks on the same record elsewhere.
                    lock (script)
                    {
                        try
                        {
                            // Flattens e.Object's top-level properties into a string dictionary by
                            // serializing and re-reading it. Serialization errors are marked
                            // handled, so the properties that cause them are skipped. A null
                            // e.Object gives JSON null and therefore a null dictionary. A property
                            // holding a nested object or array makes the deserialization throw,
                            // and the catch then logs the error without calling the script.
                            var data = JsonConvert.DeserializeObject<Dictionary<string, string>>(
                                JsonConvert.SerializeObject(e.Object, Newtonsoft.Json.Formatting.Indented, new JsonSerializerSettings
                                {
                                    ContractResolver = new IgnoreGuidsResolver(),
                                    Error = (serializer, err) =>
                                    {
                                        err.ErrorContext.Handled = true;
                                    }
                                })
                            );
                            using (LuaFunction function = state.GetFunction(script.FunctionName))
                            {
                                // Arguments are the source dictionary, the receiver Id as a
                                // string, the raw array and its valid length. e.Data may be longer
                                // than e.Length.
                                function.Call(data, source.Id.ToString(), e.Data, e.Length);
                            }
                            data = null;
                        }
                        catch (Exception ex)
                        {

                            // Only the first e.Length bytes are logged, encoded as base64.
                            Log("[LuaEngine] - Exception occured while executing script " + script.FunctionName + " for DataReceievdBytes callback with data b64'" + Convert.ToBase64String(e.Data, 0, e.Length) + "'");
                            Log("[LuaEngine] - " + ex.ToString());
                            // Logs each inner exception in turn, so the root cause of a wrapped
                            // Lua or reflection error is kept.
                            while (ex.InnerException != null)
                            {
                                ex = ex.InnerException;
                                Log(ex.ToString());
                            }
                        }
                    }
                }

                // JSON and XML scripts are skipped entirely when e.Length is 0, whereas bytes
                // scripts run even for an empty message.
                var jsonScripts = scripts.Values.Where(s => s.Enabled &&
                                                            (s.DataReceiverId == -1 || s.DataReceiverId.Equals(source.Id)) &&
                                                            s.Callback == AvailableCallbacks.DataReceivedJson);

                // Process 'DataReceivedJson' scripts
                if (e.Length > 0)
                {
                    // Convert received data to a JSON string
                    string jsonString = Encoding.UTF8.GetString(e.Data, 0, e.Length);
                    // The payload is decoded once, but each script parses it again, so invalid
                    // JSON is logged once per matching script.
                    foreach (var script in jsonScripts)
                    {
                        lock (script)
                        {
                            try
                            {
                                // Deserialize the source object to a dictionary
                                var data = JsonConvert.DeserializeObject<Dictionary<string, string>>(
                                    JsonConvert.SerializeObject(e.Object, Newtonsoft.Json.Formatting.Indented, new JsonSerializerSettings
                                    {
                                        ContractResolver = new IgnoreGuidsResolver(),
                                        Error = (serializer, err) =>
                                        {
                                            err.ErrorContext.Handled = true;
                                        }
                                    })
                                );


                                // Parse failures throw here and go to the catch, so the script is
                                // not called for input that is not valid JSON.
                                var json = JsonConvert.DeserializeObject<IDictionary<string, object>>(jsonString,
                                    new NestedDictionaryConverter());
                                // Get and call the Lua function
                                using (LuaFunction function = state.GetFunction(script.FunctionName))
                                {
                                    // The fourth argument is the constant 1 rather than a length.
                                    function.Call(data, source.Id.ToString(), json, 1);
                                }

                                data = null;
                                json = null;
                            }
                            catch (Exception ex)
                            {

                                Log("[LuaEngine] - Exception occured while executing script " + script.FunctionName + " for DataReceivedJson callback with data '" + Convert.ToBase64String(e.Data, 0, e.Length) + "'");
                                Log("[LuaEngine] - " + ex.ToString());
                                while (ex.InnerException != null)
                                {
                                    ex = ex.InnerException;
                                    Log(ex.ToString());
                                }
                            }
                        }
                    }
                }

                // Control characters are stripped and the text is split into records once per
                // message. Then every record is offered to every matching XML script.
                var xmlScripts = scripts.Values.Where(s => s.Enabled &&
                                                            (s.DataReceiverId == -1 || s.DataReceiverId.Equals(source.Id)) &&
                                                            s.Callback == AvailableCallbacks.DataReceivedXml);

                // Process 'DataReceivedXml' scripts
                if (e.Length > 0)
                {
                    // Preprocess the received data for multi-record XML handling
                    string xmlString = Encoding.UTF8.GetString(e.Data, 0, e.Length);
                    // Removes every Unicode control and format character but CR, LF, tab and the
                    // surrogate halves of characters beyond the BMP, so that stray framing bytes
                    // do not break LoadXml.
                    string preprocessedData = Regex.Replace(xmlString, @"[\p{C}-[\r\n\t\p{Cs}]]+", string.Empty);

                    // Split by '<?' to handle multiple XML records
                    string[] xmlRecords = preprocessedData.Split(new[] { "<?" }, StringSplitOptions.RemoveEmptyEntries);

                    // Splitting on "<?" drops the empty piece before a leading declaration. For
                    // "<?xml version='1.0'?><a/><?xml version='1.0'?><b/>" the pieces are "xml
                    // version='1.0'?><a/>" and "xml version='1.0'?><b/>", and each gets "<?" added
                    // back below. A payload with no "<?", such as "<a/>", stays one record.
                    foreach (var xmlRecord in xmlRecords)
                    {
                        // Re-add '<?' and trim
                        string singleRecord = xmlRecord;
                        // A piece that already starts with "<" is text that came before the first
                        // "<?" and is kept as it is.
                        if (!singleRecord.StartsWith("<"))
                        {
                            singleRecord = "<?" + singleRecord;
                        }
                        // Trimming after the prefix is re-added removes whitespace that separated
                        // records.
                        singleRecord = singleRecord.Trim();

                        // Process each matching script
                        foreach (var script in xmlScripts)
                        {
                            lock (script)
                            {
                                try
                                {
                                    // Deserialize the source object to a dictionary
                                    var sourceData = JsonConvert.DeserializeObject<Dictionary<string, string>>(
                                        JsonConvert.SerializeObject(e.Object, Newtonsoft.Json.Formatting.Indented, new JsonSerializerSettings
                                        {
                                            ContractResolver = new IgnoreGuidsResolver(),
                                            Error = (serializer, err) =>
                                            {
                                                err.ErrorContext.Handled = true;
                                            }
                                        })
                                    );

                                    // Process XML data
                                    XmlDocument xmlDocument = new XmlDocument();
                                    // With no resolver, DTD references and external entities in
                                    // the record are not fetched while loading.
                                    xmlDocument.XmlResolver = null;
                                    // Every record is written to the log at Info level before it
                                    // is parsed.
                                    Logger.Info(singleRecord);
                                    // A malformed record throws XmlException and is logged by the
                                    // catch. Later scripts and records are still processed.
                                    xmlDocument.LoadXml(singleRecord);
                                    // Converts the document to JSON using Json.NET's XML mapping,
                                    // in which attributes get an @ prefix and mixed text becomes
                                    // #text. For example, <a x='1'>t</a> becomes
                                    // {"a":{"@x":"1","#text":"t"}} before the nested dictionary is
                                    // built.
                                    var xJson = JsonConvert.DeserializeObject<IDictionary<string, object>>(
                                        JsonConvert.SerializeXmlNode(xmlDocument),
                                new NestedDictionaryConverter());
                                    // Get and call the Lua function
                                    using (LuaFunction function = state.GetFunction(script.FunctionName))
                                    {
                                        // As with JSON scripts, the fourth argument is the
                                        // constant 1.
                                        function.Call(sourceData, source.Id.ToString(), xJson, 1);
                                    }

                                    sourceData = null;
                                    xJson = null;
                                }
                                catch (Exception ex)
                                {

                                    // Here the failing record's text is logged, not a base64
                                    // payload.
                                    Log("[LuaEngine] - Exception occured while executing script " + script.FunctionName + " for DataReceivedXml callback with data " + singleRecord + "'");
                                    Log("[LuaEngine] - " + ex.ToString());
                                    while (ex.InnerException != null)
                                    {
                                        ex = ex.InnerException;
                                        Log(ex.ToString());
                                    }
                                }
                            }
                        }
                    }
                }
                #region DataReceiveUtf8
                // Unlike JSON and XML, UTF-8 scripts are not skipped for an empty message. They
                // receive an empty string.
                var utf8Scripts = scripts.Values.Where(s => s.Enabled &&
                                                                        (s.DataReceiverId == -1 || s.DataReceiverId.Equals(source.Id)) &&
                                                                        s.Callback == AvailableCallbacks.DataReceivedUtf8);

                // Process 'DataReceivedUtf8' scripts
                if (utf8Scripts.Count() > 0)
                {
                    // Decoded once, and only when at least one UTF-8 script matches.
                    string utf8String = Encoding.UTF8.GetString(e.Data, 0, e.Length);
                    foreach (var script in utf8Scripts)
                    {
                        lock (script)
                        {
                            try
                            {
                                // Serialize the event and its source to dictionaries
                                string eventObject = JsonConvert.SerializeObject(e,
                                                                                    Newtonsoft.Json.Formatting.Indented,
                                                                                    new JsonSerializerSettings
                                                                                    {
                                                                                        ContractResolver = new IgnoreGuidsResolver(),
                                                                                        Error = (serializer, err) =>
                                                                                        {
                                                                                            err.ErrorContext.Handled = true;
                                                                                        }
                                                                                    });
                                // The receiver itself is flattened too and passed as the fourth
                                // Lua argument.
                                string sourceObject = JsonConvert.SerializeObject(sender,
                                                                                    Newtonsoft.Json.Formatting.Indented,
                                                                                    new JsonSerializerSettings
                                                                                    {
                                                                                        ContractResolver = new IgnoreGuidsResolver(),
                                                                                        Error = (serializer, err) =>
                                                                                        {
                                                                                            err.ErrorContext.Handled = true;
                                                                                        }
                                                                                    });
                                // This flattens the whole event args, not just e.Object. A byte
                                // array serializes as a base64 string and fits a string value, but
                                // any property holding a nested object or array makes this throw,
                                // and the script is then skipped and logged.
                                var data = JsonConvert.DeserializeObject<Dictionary<string, string>>(
                                    eventObject
                                );
                                var sourceDictionary = JsonConvert.DeserializeObject<Dictionary<string, string>>(
                                    sourceObject
                                );
                                // Get and call the Lua function
                                using (LuaFunction function = state.GetFunction(script.FunctionName))
                                {
                                    // Arguments are the event dictionary, the receiver Id, the
                                    // decoded text and the receiver dictionary.
                                    function.Call(data, source.Id.ToString(), utf8String, sourceDictionary);
                                }

                                eventObject = null;
                                data = null;
                            }
                            catch (Exception ex)
                            {

                                // The decoded text is logged as it is, not as base64.
                                Log("[LuaEngine] - Exception occured while executing script " + script.FunctionName + " for DataReceievdUtf8 callback with data '" + utf8String + "'");
                                Log("[LuaEngine] - " + ex.ToString());
                                while (ex.InnerException != null)
                                {
                                    ex = ex.InnerException;
                                    Log(ex.ToString());
                                }
                            }
                        }
                    }
                }

                // Axia scripts run only for the exact AxiaRxDataChannel type. e.Object is passed
                // through an "as" cast, so any other object type reaches Lua as nil.
                if (sender.GetType() == typeof(AxiaRxDataChannel))
                {
                    var axiaScripts = scripts.Values.Where(s => s.Enabled &&
                                  (s.DataReceiverId == -1 || s.DataReceiverId.Equals(source.Id)) &&
                                  s.Callback == AvailableCallbacks.AxiaDataReceived);

                    // Process 'AxiaDataReceived' scripts
                    foreach (var script in axiaScripts)
                    {
                        lock (script)
                        {
                            try
                            {
                                // Get and call the Lua function
                                using (LuaFunction function = state.GetFunction(script.FunctionName))
                                {
                                    // Arguments are the receiver Id and the response list. No
                                    // payload dictionary is passed.
                                    function.Call(source.Id.ToString(), e.Object as List<ResponseObject>);
                                }
                            }
                            catch (Exception ex)
                            {

                                Log("[LuaEngine] - Exception occured while executing script " + script.FunctionName + " for AxiaDataReceived callback with data " + JsonConvert.SerializeObject(e.Object));
                                Log("[LuaEngine] - " + ex.ToString());
                                while (ex.InnerException != null)
                                {
                                    ex = ex.InnerException;
                                    Log(ex.ToString());
                                }
                            }
                        }
                    }
                }
                // For event timer sources, every enabled AxiaDataReceived script bound to this
                // receiver, or to all receivers, is called with the Axia-style arguments.
                if (source.Type == "eventTimer")
                {
                    // These are the same AxiaDataReceived records that the previous block selects.
                    // A receiver that is an AxiaRxDataChannel and also reports Type eventTimer
                    // runs each of them twice for one message.
                    var eventTimerScripts = scripts.Values.Where(s => s.Enabled &&
                                                                        (s.DataReceiverId == -1 || s.DataReceiverId.Equals(source.Id)) &&
                                                                        s.Callback == AvailableCallbacks.AxiaDataReceived);

                    // Process 'EventTimer' scripts
                    foreach (var script in eventTimerScripts)
                    {
                        lock (script)
                        {
                            try
                            {
                                // Get and call the Lua function
                                using (LuaFunction function = state.GetFunction(script.FunctionName))
                                {
                                    // Same arguments as the Axia call. A non-list e.Object is
                                    // passed as nil.
                                    function.Call(source.Id.ToString(), e.Object as List<ResponseObject>);
                                }
                            }
                            catch (Exception ex)
                            {
                                Log("[LuaEngine] - Exception occurred while executing script " + script.FunctionName + " for EventTimer callback with data " + JsonConvert.SerializeObject(e.Object));
                                Log("[LuaEngine] - " + ex.ToString());
                                while (ex.InnerException != null)
                                {
                                    ex = ex.InnerException;
                                    Log(ex.ToString());
                                }
                            }
                        }
                    }
                }
                #endregion
            }
        }

        /// <summary>
        /// Called directly from Lua with no identifier, it applies the table at once. Called from a
        /// delay timer with an identifier, it must first claim its activeTimers entry, or it does
        /// nothing. The using block releases the LuaTable reference on every path, including the
        /// early return.
        /// </summary>
        public void SetMetadataTable(int Id, LuaTable table, string identifier = null)
        {
            using (table)
            {
                if (identifier != null)
                {
                    // A missing entry means the delay was cancelled, or this call was made with an
                    // identifier that has no pending timer.
                    if (activeTimers.TryGetValue(identifier, out Timer timer))
                    {
                        // Timer found, proceed with canceling and removing
                        int attempts = 3;
                        // Up to three removals 15 ms apart. If all three fail, attempts counts
                        // down 3, 2, 1, 0 and the warning below fires. Success on the first try
                        // breaks with attempts still 3, and success on the third leaves it at 1.
                        do
                        {
                            if (activeTimers.TryRemove(identifier, out Timer removedTimer))
                            {
                                // Successfully removed the timer

                                break; // Exit the loop as the removal was successful
                            }
                            else
                            {
                                // Removal failed, wait for 15ms before retrying
                                Thread.Sleep(concurrentDictionaryWaitMs);
                            }
                        } while (--attempts > 0);

                        if (attempts == 0)
                        {
                            // Log the failure to remove
                            Logger?.Warn($"[LuaEngine] - SetMetadataTable unable to remove timer with identifier {identifier}");
                        }

                        // Disposes the one-shot timer whose callback is normally the one running
                        // this code. The update still goes ahead even when removal failed.
                        timer?.Dispose();
                    }
                    else
                    {

                        // Log the failure to remove
                        Logger?.Warn($"[LuaEngine] - Set MetadataTable cancelled for Packager:{Id} because timer not found for identifier ({identifier})");


                        return; // Exit the function as no timer was found
                    }
                }

                // The packager is looked up when the update is applied, not when it was scheduled.
                if (packagers.TryGetValue(Id, out IPackager packager))
                {

                    // Table keys and values are converted with ToString, and nil values become
                    // null. Two keys that convert to the same string make ToDictionary throw
                    // ArgumentException.
                    var tableDict = state.GetTableDict(table);

                    packager.SetMetadata(tableDict.ToDictionary(k => k.Key?.ToString(), k => k.Value?.ToString()));

                }
                else
                {
                    Logger?.Warn($"[LuaEngine] - SetMetdataTable called couldn't find Packager with ID {Id}");
                }
            }

        }

        /// <summary>
        /// Public entry point for Lua. The work is done in the private method, which logs the same
        /// line again.
        /// </summary>
        public void SetMetadataTableWithDelay(int Id, LuaTable table, int delay, string identifier = null)
        {
            Logger?.Info($"[LuaEngine] - Setting MetaTable with delay {delay}ms {JsonConvert.SerializeObject(table)} with id {identifier}");
            setMetadataTableWithDelay(Id, table, delay, identifier);
        }
        private void setMetadataTableWithDelay(int Id, LuaTable table, int delay, string identifier = null)
        {
            Logger?.Info($"[LuaEngine] - Setting MetaTable with delay {delay}ms {JsonConvert.SerializeObject(table)} with id {identifier}");
            // A GUID identifier is not returned to the caller, so a delay scheduled without an
            // identifier cannot be cancelled or replaced later.
            if (identifier == null)
            {
                //default to GUID
                identifier = Guid.NewGuid().ToString();
            }

            // The timer fires once, started only once it is stored, so that even a delay of 0
            // finds its entry. A delay of -1 (Timeout.Infinite) means it never fires, and other
            // negative values make Change throw.
            Timer timer = new Timer(_ =>
            {
                // The identifier is passed so that SetMetadataTable claims this entry before
                // applying the table.
                SetMetadataTable(Id, table, identifier);
            }, null, Timeout.Infinite, Timeout.Infinite);

            // Disposing the earlier timer means the last call for an identifier wins. The earlier
            // update never fires unless its callback had already started.
            if (activeTimers.TryGetValue(identifier, out Timer lastTimer))
            {
                lastTimer.Dispose();
                Logger?.Info("[LuaEngine] - Disposing of previously delayed setmetadata with Identifier " + identifier);
            }
            // Store the new timer, overwriting any existing timer with the same identifier
            activeTimers.AddOrUpdate(identifier, timer, (key, oldTimer) => timer);
            // Timeout.Infinite as the period keeps the timer one-shot.
            timer.Change(delay, Timeout.Infinite);
        }

        public void SetMetadataTableByTime(int Id, LuaTable table, DateTime DueTime, string identifier = null)
        {
            Logger?.Info($"[LuaEngine] - Setting MetaTable with duetime {DueTime.ToString("o")} {JsonConvert.SerializeObject(table)} with id {identifier}");
            // Converts the due time to a delay relative to local now. For a DueTime 2.5 s ahead,
            // the delay is 2500. A due time already in the past gives a delay of 0.
            setMetadataTableWithDelay(Id, table, Math.Max(0, (int)DueTime.Subtract(DateTime.Now).TotalMilliseconds), identifier);
        }

        /// <summary>
        /// Same claim-then-apply scheme as SetMetadataTable, for a single key and value.
        /// </summary>
        public void SetMetadata(int Id, string Key, string Value, string identifier = null)
        {

            if (identifier != null)
            {
                if (activeTimers.TryGetValue(identifier, out Timer timer))
                {
                    // Timer found, proceed with canceling and removing
                    int attempts = 3;
                    do
                    {
                        if (activeTimers.TryRemove(identifier, out Timer removedTimer))
                        {
                            // Successfully removed the timer

                            break; // Exit the loop as the removal was successful
                        }
                        else
                        {
                            // Removal failed, wait for 15ms before retrying
                            Thread.Sleep(concurrentDictionaryWaitMs);
                        }
                    } while (--attempts > 0);

                    if (attempts == 0)
                    {
                        // Log the failure to remove
                        Logger?.Warn($"[LuaEngine] - SetMetadata unable to remove timer with identifier {identifier}");
                    }

                    // Disposes the fired one-shot timer. The metadata is still set if removal
                    // failed.
                    timer.Dispose();
                }
                else
                {

                    // Log the failure to remove
                    Logger?.Warn($"[LuaEngine] - Set Metadata cancelled for Packager:{Id} {Key}:{Value} because timer not found for identifier ({identifier})");


                    return; // Exit the function as no timer was found
                }
            }


            // An unknown packager Id only logs a warning, both for direct calls and when a delay
            // fires.
            if (packagers.TryGetValue(Id, out IPackager pack))
            {
                pack.SetMetadata(Key, Value);
            }
            else
            {
                Logger?.Warn($"[LuaEngine] - SetMetdata called couldn't find Packager with ID {Id}");
            }
        }

        /// <summary>
        /// Public entry point for Lua. It logs and delegates.
        /// </summary>
        public void SetMetadataWithDelay(int id, string Key, string Value, int delay, string identifier = null)
        {
            Logger?.Info($"[LuaEngine] - Setting Metadata with delay {delay}ms {Key}:{Value} with id {identifier}");
            setMetadataWithDelay(id, Key, Value, delay, identifier);
        }
        /// <summary>
        /// Same scheduling as setMetadataTableWithDelay, but the timer callback calls SetMetadata
        /// with the key and value.
        /// </summary>
        private void setMetadataWithDelay(int id, string Key, string Value, int delay, string identifier = null)
        {
            if (identifier == null)
            {
                //default to GUID
                identifier = Guid.NewGuid().ToString();
            }

            // The timer is created stopped and only started once it is stored, so even a delay of
            // 0 finds its entry when it fires.
            Timer timer = new Timer(_ =>
            {
                SetMetadata(id, Key, Value, identifier);
            }, null, Timeout.Infinite, Timeout.Infinite);

            // An earlier pending update with this identifier is disposed so that only the newest
            // one fires.
            if (activeTimers.TryGetValue(identifier, out Timer lastTimer))
            {
                lastTimer.Dispose();
                Logger?.Info("[LuaEngine] - Disposing of previously delayed setmetadata with Identifier " + identifier);
            }
            // Store the new timer, overwriting any existing timer with the same identifier
            activeTimers.AddOrUpdate(identifier, timer, (key, oldTimer) => timer);
            // A delay of -1 leaves the timer stored but never firing. Other negative values make
            // Change throw.
            timer.Change(delay, Timeout.Infinite);
        }

        /// <summary>
        /// A DueTime 1500 ms after local now gives a delay of 1500.
        /// </summary>
        public void SetMetadataByTime(int id, string Key, string Value, DateTime DueTime, string identifier = null)
        {
            Logger?.Info($"[LuaEngine] - Setting Metadata with duetime {DueTime.ToString("o")} {Key}:{Value} with id {identifier}");
            // The delay is computed against local time. A UTC DueTime is still subtracted from
            // local now without conversion. A due time already in the past gives a delay of 0.
            setMetadataWithDelay(id, Key, Value, Math.Max(0, (int)DueTime.Subtract(DateTime.Now).TotalMilliseconds), identifier);
        }

        // Splice scheduling entry points exposed to Lua. Each builds a SPLICE
        // command and hands it to the target packager as metadata.

        public void ScheduleSplice(int id, double eventId, double delayMs, double durationMs, double announceMs = 0)
        {
            // eventId arrives as a Lua number and is truncated by the cast, so 42.9 gives 42.
            // Numbers are written with F0 in the invariant culture, so they appear as whole digits
            // with no separators under any locale. For example, ScheduleSplice(3, 42, 2000, 30000,
            // 8000) sends "ACTION=OUT;ID=42;IN=2000;DURATION=30000;ANNOUNCE=8000" to packager 3.
            Logger?.Info($"[LuaEngine] - ScheduleSplice packager:{id} event:{(uint)eventId} in {delayMs}ms " +
                          $"duration {durationMs}ms announce {announceMs}ms");
            var payload = $"ACTION=OUT;ID={(uint)eventId};" +
                          $"IN={delayMs.ToString("F0", System.Globalization.CultureInfo.InvariantCulture)};" +
                          $"DURATION={durationMs.ToString("F0", System.Globalization.CultureInfo.InvariantCulture)};" +
                          $"ANNOUNCE={announceMs.ToString("F0", System.Globalization.CultureInfo.InvariantCulture)}";
            SendSplice(id, payload);
        }

        // Absolute epoch schedule: 'epochMs' is milliseconds since the Unix epoch.
        public void ScheduleSpliceAtEpoch(int id, double eventId, double epochMs, double durationMs, double announceMs = 0)
        {
            // Uses AT in place of IN. An epochMs of 1234.4 is written as AT=1234.
            Logger?.Info($"[LuaEngine] - ScheduleSpliceAtEpoch packager:{id} event:{(uint)eventId} at epoch {epochMs:F0} " +
                          $"duration {durationMs}ms announce {announceMs}ms");
            var payload = $"ACTION=OUT;ID={(uint)eventId};" +
                          $"AT={epochMs.ToString("F0", System.Globalization.CultureInfo.InvariantCulture)};" +
                          $"DURATION={durationMs.ToString("F0", System.Globalization.CultureInfo.InvariantCulture)};" +
                          $"ANNOUNCE={announceMs.ToString("F0", System.Globalization.CultureInfo.InvariantCulture)}";
            SendSplice(id, payload);
        }

        // Absolute wall-clock schedule. startTime is converted to UTC unless it
        // already is UTC.
        public void ScheduleSpliceAt(int id, double eventId, DateTime startTime, double durationMs, double announceMs = 0)
        {
            // A value with Unspecified kind is treated as local time by ToUniversalTime. The "o"
            // format then writes a round-trip ISO 8601 string ending in Z.
            var utc = startTime.Kind == DateTimeKind.Utc ? startTime : startTime.ToUniversalTime();
            Logger?.Info($"[LuaEngine] - ScheduleSpliceAt packager:{id} event:{(uint)eventId} at {utc:o} " +
                          $"duration {durationMs}ms announce {announceMs}ms");
            var payload = $"ACTION=OUT;ID={(uint)eventId};" +
                          $"AT={utc.ToString("o", System.Globalization.CultureInfo.InvariantCulture)};" +
                          $"DURATION={durationMs.ToString("F0", System.Globalization.CultureInfo.InvariantCulture)};" +
                          $"ANNOUNCE={announceMs.ToString("F0", System.Globalization.CultureInfo.InvariantCulture)}";
            SendSplice(id, payload);
        }

        /// <summary>
        /// A cancel carries only the action and the truncated event Id, under the same SPLICE key.
        /// </summary>
        public void CancelSplice(int id, double eventId)
        {
            Logger?.Info($"[LuaEngine] - CancelSplice packager:{id} event:{(uint)eventId}");
            var payload = $"ACTION=CANCEL;ID={(uint)eventId}";
            SendSplice(id, payload);
        }

        /// <summary>
        /// Returns the packager's SPLICE metadata, or an empty JSON array
        /// when the packager is not found.
        /// </summary>
        public string GetScheduledSplices(int id)
        {
            // Returns whatever string the packager reports for its SPLICE key. The "[]" fallback
            // applies only when the packager Id is unknown.
            if (packagers.TryGetValue(id, out IPackager pack))
            {
                return pack.GetMetadata("SPLICE");
            }
            Logger?.Warn($"[LuaEngine] - GetScheduledSplices couldn't find Packager with ID {id}");
            return "[]";
        }

        /// <summary>
        /// Sends a SPLICE metadata command to the targeted packager.
        /// </summary>
        private void SendSplice(int id, string payload)
        {
            // With an unknown packager Id the command is dropped, and only a warning with the
            // payload is logged.
            if (packagers.TryGetValue(id, out IPackager pack))
            {
                pack.SetMetadata("SPLICE", payload);
            }
            else
            {
                Logger?.Warn($"[LuaEngine] - splice command couldn't find Packager with ID {id} ({payload})");
            }
        }

        /// <summary>
        /// Can be used to cancel a timer and avoid the Set Metadata taking place
        /// </summary>
        /// <param name="identifier"></param>
        public void CancelSetMetadataWithDelay(string identifier)
        {
            // Timer found, proceed with canceling and removing
            if (activeTimers.TryGetValue(identifier, out Timer timer))
            {
                // Removes and disposes the pending timer, so its callback never fires unless it
                // had already started. An unknown identifier is a no-op. Because the map is
                // shared, this also cancels a delayed UDP send with the same identifier.
                int attempts = 3;
                do
                {
                    if (activeTimers.TryRemove(identifier, out Timer removedTimer))
                    {
                        // Successfully removed the timer

                        break; // Exit the loop as the removal was successful
                    }
                    else
                    {
                        // Removal failed, wait for 15ms before retrying
                        Thread.Sleep(concurrentDictionaryWaitMs);
                    }
                } while (--attempts > 0);

                if (attempts == 0)
                {
                    // Log the failure to remove
                    Logger?.Warn($"[LuaEngine] - CancelSetMetadataWithDelay unable to remove timer with identifier {identifier}");
                }

                // Dispose does not wait for a callback that is already running, so an update that
                // was just firing can still complete.
                timer.Dispose();
            }
        }

        /// <summary>
        /// Schedules a UDP packet to be sent with a delay.
        /// </summary>
        /// <param name="port">Destination UDP port</param>
        /// <param name="ip">Destination IP address</param>
        /// <param name="message">Message to send</param>
        /// <param name="delay">Delay in milliseconds</param>
        /// <param name="identifier">Optional unique identifier for the delay timer</param>
        public void SendUdpWithDelay(int port, string ip, string message, int delay, string identifier = null)
        {
            // Public entry point for Lua. It logs and delegates.
            Logger?.Info($"[LuaEngine] - Sending UDP with delay {delay}ms to {ip}:{port} - {message} with id {identifier}");
            sendUdpWithDelay(port, ip, message, delay, identifier);
        }

        /// <summary>
        /// Private implementation of delayed UDP sending.
        /// </summary>
        private void sendUdpWithDelay(int port, string ip, string message, int delay, string identifier = null)
        {
            // As with metadata delays, a generated GUID cannot be used later to cancel this send.
            if (identifier == null)
            {
                // Default to GUID
                identifier = Guid.NewGuid().ToString();
            }

            // The callback passes the identifier so that SendUdp claims this entry before sending.
            // Unlike the metadata variants, this timer is started as it is constructed.
            Timer timer = new Timer(_ =>
            {
                SendUdp(port, ip, message, identifier);
            }, null, delay, Timeout.Infinite);

            // Dispose of any previously set timer with the same identifier
            if (activeTimers.TryGetValue(identifier, out Timer lastTimer))
            {
                // A pending send with the same identifier is disposed, so only the newest one goes
                // out.
                lastTimer.Dispose();
                Logger?.Info($"[LuaEngine] - Disposing of previously delayed UDP send with Identifier {identifier}");
            }

            // Store the new timer, overwriting any existing timer with the same identifier
            activeTimers.AddOrUpdate(identifier, timer, (key, oldTimer) => timer);
        }

        /// <summary>
        /// Sends a UDP packet immediately or can be combined with delayed method using identifier.
        /// </summary>
        /// <param name="port">Destination UDP port</param>
        /// <param name="ip">Destination IP address</param>
        /// <param name="message">Message to send</param>
        /// <param name="identifier">Optional unique identifier for the timer to cancel</param>
        public void SendUdp(int port, string ip, string message, string identifier = null)
        {
            // A non-null identifier marks the delayed path. The send happens only if this call can
            // claim the pending entry.
            if (identifier != null)
            {
                if (activeTimers.TryGetValue(identifier, out Timer timer))
                {
                    int attempts = 3;
                    do
                    {
                        if (activeTimers.TryRemove(identifier, out Timer removedTimer))
                        {
                            break; // Success
                        }
                        else
                        {
                            Thread.Sleep(concurrentDictionaryWaitMs);
                        }
                    } while (--attempts > 0);

                    if (attempts == 0)
                    {
                        Logger?.Warn($"[LuaEngine] - SendUdp unable to remove timer with identifier {identifier}");
                    }

                    // Disposes the fired one-shot timer. The send still goes ahead if removal
                    // failed.
                    timer.Dispose();
                }
                else
                {
                    Logger?.Warn($"[LuaEngine] - SendUdp cancelled to {ip}:{port} - message: {message} because timer not found for identifier ({identifier})");
                    return;
                }
            }

            // Failures are logged and not thrown, so the calling script never sees an error. They
            // include a non-address string, which makes IPAddress.Parse throw FormatException, a
            // port outside 0 to 65535, and socket errors.
            try
            {
                // A new client is created for each packet and disposed right after sending.
                using (UdpClient udpClient = new UdpClient())
                {
                    // IPAddress.Parse accepts only literal IPv4 or IPv6 addresses, not host names.
                    IPEndPoint remoteEP = new IPEndPoint(IPAddress.Parse(ip), port);
                    // The message is sent as its UTF-8 bytes, with no terminator added.
                    byte[] data = Encoding.UTF8.GetBytes(message);
                    udpClient.Send(data, data.Length, remoteEP);
                    Logger?.Info($"[LuaEngine] - Sent UDP to {ip}:{port} - message: {message}");
                }
            }
            catch (Exception ex)
            {
                Logger?.Error($"[LuaEngine] - Error sending UDP to {ip}:{port}: {ex.Message}", ex);
            }
        }

        /// <summary>
        /// Cancels a delayed UDP send operation.
        /// </summary>
        /// <param name="identifier">Identifier of the timer to cancel</param>
        public void CancelSendUdpWithDelay(string identifier)
        {
            // Works like CancelSetMetadataWithDelay on the same shared map. It is not registered
            // as a Lua function.
            if (activeTimers.TryGetValue(identifier, out Timer timer))
            {
                int attempts = 3;
                do
                {
                    if (activeTimers.TryRemove(identifier, out Timer removedTimer))
                    {
                        break; // Success
                    }
                    else
                    {
                        Thread.Sleep(concurrentDictionaryWaitMs);
                    }
                } while (--attempts > 0);

                if (attempts == 0)
                {
                    Logger?.Warn($"[LuaEngine] - CancelSendUdpWithDelay unable to remove timer with identifier {identifier}");
                }

                timer.Dispose();
            }
        }

        /// <summary>
        /// Reads from the first AxiaRxDataChannel only. With no Axia receiver, or a port it does
        /// not know, the result is five pins all true.
        /// </summary>
        public bool[] GetGPI(int port)
        {
            var arx = dataChannelReceives.Values.FirstOrDefault(receiver => receiver.GetType() == typeof(AxiaRxDataChannel)) as AxiaRxDataChannel;
            if (arx != null && arx.GPIs.ContainsKey(port))
            {
                return arx.GPIs[port].Pins;
            }
            // The fallback is a new five-element array on every call.
            return new bool[] { true, true, true, true, true };
        }

        public bool[] GetGPO(int port)
        {
            // Same lookup and fallback as GetGPI, over the receiver's GPO map.
            var arx = dataChannelReceives.Values.FirstOrDefault(receiver => receiver.GetType() == typeof(AxiaRxDataChannel)) as AxiaRxDataChannel;
            if (arx != null && arx.GPOs.ContainsKey(port))
            {
                return arx.GPOs[port].Pins;
            }
            return new bool[] { true, true, true, true, true };
        }

        /// <summary>
        /// Returns the subscription address for the port, or an empty string when there is no Axia
        /// receiver or no subscription for that port.
        /// </summary>
        public string GetCFGGPO(int port)
        {
            var arx = dataChannelReceives.Values.FirstOrDefault(receiver => receiver.GetType() == typeof(AxiaRxDataChannel)) as AxiaRxDataChannel;
            if (arx != null && arx.GPOSubscriptions.ContainsKey(port))
            {
                return arx.GPOSubscriptions[port].address;
            }
            return "";
        }


        /// <summary>
        /// Registered for Lua, and also used internally for script errors. message is passed as an
        /// object, so a Lua value reaches the logger unconverted.
        /// </summary>
        public void Log(object message)
        {
            Logger?.Info(message);
            LuaDebugMessage?.Invoke(this, message);
        }

        /// <summary>
        /// Registered for Lua. The three strings are packed into the event args in the order given.
        /// </summary>
        public void Email(string Subject, string MessageBody, string ToAddress)
        {
            EmailEvent?.Invoke(this, new EmailEventArgs { Subject = Subject, MessageBody = MessageBody, ToAddress = ToAddress });
        }
        /// <summary>
        /// Matches on Name, not Id, and takes the first match in map order. An unknown name gives
        /// 0, which GetProcessorLatencyMs also turns into 0.
        /// </summary>
        public int GetProcessorLatency(string name)
        {
            var encoder = encoders.Values.FirstOrDefault(device => device.Name == name);

            if (encoder != null)
            {
                return encoder.GetProcessorLatency();
            }
            else
            {
                return 0;
            }
        }
        public long GetProcessorLatencyMs(string name)
        {
            // Uses long arithmetic so the multiplication cannot overflow, and integer division
            // truncates. For example, 480 gives 480 * 1000 / 48000 = 10, 1000 gives 20, and 47
            // gives 0.
            return GetProcessorLatency(name) * 1000L / 48000L;
        }

        /// <summary>
        /// Public and set per instance. Change it before any persistence call to use another file.
        /// </summary>
        public string databaseFilePath = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "cleanstreamserver.db");

        /// <summary>
        /// There are four cases. A live variable with a null value returns its stored value, or ""
        /// when that is null. A live variable with a value overwrites it and returns it. A missing
        /// name with a value inserts a record. A missing name with no value returns null. Names
        /// match exactly, and soft-deleted records are ignored, so a deleted name can be created
        /// again.
        /// </summary>
        public object LoadOrCreatePersistantVariable(string name, object value = null)
        {
            using (var db = new LiteDatabase(databaseFilePath))
            {
                var variables = db.GetCollection<PersistantVariable>("persistantVariables");

                // Find existing variable
                var existingVariable = variables.FindOne(v => v.Name == name && v.DeletedAt == null);

                if (existingVariable != null)
                {
                    // Update the existing variable if a new value is provided
                    if (value == null)
                    {
                        // A stored null comes back as an empty string, so a script can tell an
                        // existing variable apart from a missing one, which returns nil.
                        return existingVariable.Value != null ? existingVariable.Value : "";
                    }
                    else
                    {
                        existingVariable.Value = value;
                        existingVariable.UpdatedAt = DateTime.UtcNow;
                        // DataType records the CLR type name of the value that arrived from Lua,
                        // for example String for a string.
                        existingVariable.DataType = value.GetType().Name;

                        variables.Update(existingVariable);
                        return existingVariable.Value;
                    }
                }
                else
                {
                    // Create a new variable if it doesn't exist and a new value is provided
                    if (value != null)
                    {
                        Logger?.Debug("Persistant variable '" + name + "' not found, creating");
                        var now = DateTime.UtcNow;
                        // The record gets a new GUID string as its Id. Lookups are by Name and
                        // DeletedAt only.
                        PersistantVariable newVariable = new PersistantVariable
                        {
                            Name = name,
                            CreatedAt = now,
                            UpdatedAt = now,
                            Id = Guid.NewGuid().ToString(),
                            Value = value ?? "",
                            DataType = value?.GetType().Name ?? "String"
                        };
                        variables.Insert(newVariable);
                        return newVariable.Value;
                    }
                    else
                    {
                        //pvariable provided and not found, return null
                        Logger?.Debug("Persistant variable '" + name + "' not found");
                        // Reaches the Lua caller as nil.
                        return null;

                    }
                }
            }
        }

        /// <summary>
        /// newValue must not be null when the variable exists, because its type name is read. If
        /// the variable is missing, it is created through LoadOrCreatePersistantVariable, and a
        /// null newValue then creates nothing.
        /// </summary>
        public void UpdatePersistantVariable(string name, string newValue)
        {
            using (var db = new LiteDatabase(databaseFilePath))
            {
                var variables = db.GetCollection<PersistantVariable>("persistantVariables");

                var existingVariable = variables.FindOne(v => v.Name == name && v.DeletedAt == null);

                if (existingVariable != null)
                {
                    existingVariable.Value = newValue;
                    existingVariable.UpdatedAt = DateTime.UtcNow;
                    existingVariable.DataType = newValue.GetType().Name;
                    variables.Update(existingVariable);
                    return;
                }
            }
            // Created once this connection is closed: the file admits one connection at a time.
            LoadOrCreatePersistantVariable(name, newValue);
        }

        /// <summary>
        /// Soft delete. The record stays in the file with DeletedAt set, and an unknown name is a
        /// no-op.
        /// </summary>
        public void DeletePersistantVariable(string name)
        {
            using (var db = new LiteDatabase(databaseFilePath))
            {
                var variables = db.GetCollection<PersistantVariable>("persistantVariables");

                var existingVariable = variables.FindOne(v => v.Name == name && v.DeletedAt == null);

                if (existingVariable != null)
                {
                    existingVariable.DeletedAt = DateTime.UtcNow;
                    variables.Update(existingVariable);
                }
            }
        }

        /// <summary>
        /// RDS control is not supported. These calls are accepted from scripts
        /// and do nothing.
        /// </summary>
        public void SetRdsPs(int encoderId, string text, bool now) { }
        /// <summary>
        /// Registered for Lua like SetRdsPs, and does nothing.
        /// </summary>
        public void SetRdsRt(int encoderId, bool on, string text, bool now) { }
        /// <summary>
        /// Registered for Lua like SetRdsPs, and does nothing.
        /// </summary>
        public void SetRdsTa(int encoderId, bool tp, bool ta) { }
    }


    #endregion
}
