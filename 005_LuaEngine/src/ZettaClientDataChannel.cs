/*
 * Connect starts one background thread that loops: create a ZettaClient, log in, then read events
 * until Read returns null, an error occurs or Disconnect clears running. Each event passes the
 * queue-change and site filters before Raise turns its Json into UTF-8 bytes and raises
 * DataReceived, with the site's name as Source, or its id when the client's Sites list lacks it.
 * After each pass the client is disposed; a synthetic ConnectionLost event may follow, then the
 * thread waits up to 5 s before logging in again.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using ZettaAPI;
using ZettaAPI.AbstractionModel;

namespace LuaEngine
{
    /// <summary>A Zetta site whose events the receiver passes on.</summary>
    public class ZettaSite
    {
        public int Id { get; set; }
        public string Name { get; set; }
    }

    /// <summary>
    /// Client of a Zetta automation host (through ZettaAPI): passes each event of the sites in
    /// myzettasites (every site when empty) to the scripts as its JSON line, leaves out
    /// "QueueChanged" events when ignoreQueueChanges, and reconnects 5 s after a loss. With
    /// AlertingEnabled the loss of a logged-in connection also reaches the scripts, as {"Type":"ConnectionLost"}.
    /// </summary>
    public class ZettaClientDataChannel : IDataChannelReceive
    {
        public string Name { get; set; } = "Zetta";
        public int Id { get; set; } = -1;
        public string IPAddress { get; set; } = "";
        public int Port { get; set; }
        public string Username { get; set; } = "";
        public string Password { get; set; } = "";
        public bool Enabled { get; set; } = true;
        public bool LoggingEnabled { get; set; }
        public bool AlertingEnabled { get; set; }
        public bool ignoreQueueChanges { get; set; }
        /// <summary>
        /// Left out when Json.NET serializes the channel, so the site selection is not written with
        /// its other settings.
        /// </summary>
        [JsonIgnore]
        public List<ZettaSite> myzettasites { get; set; } = new List<ZettaSite>();
        public string Type => "zettaClient";
        public bool IsConnected => client?.Connected ?? false;

        public event EventHandler<DataReceivedEventArgs> DataReceived;

        private ZettaClient client;
        /// <summary>
        /// Written by Connect and Disconnect on the caller's thread and read by the Run thread, so
        /// volatile makes each change visible to the loop.
        /// </summary>
        private volatile bool running;

        public ZettaClientDataChannel() { }

        public ZettaClientDataChannel(string ipAddress, int port, string username, string password)
        {
            IPAddress = ipAddress;
            Port = port;
            Username = username;
            Password = password;
        }

        public void Connect()
        {
            if (running || !Enabled)
            {
                return;
            }
            running = true;
            new Thread(Run) { IsBackground = true, Name = "Zetta " + IPAddress }.Start();
        }

        public void Disconnect()
        {
            running = false;
            // The Run loop checks running between events and after each pass, so the thread ends
            // once the current Read returns or fails.
            client?.Dispose();
        }

        private void Run()
        {
            while (running)
            {
                // Reset each pass: a failed Login leaves it false, so repeated failed attempts
                // only log warnings and raise no ConnectionLost events.
                bool loggedIn = false;
                try
                {
                    client = new ZettaClient();
                    client.Login(IPAddress, Port, Username, Password);
                    loggedIn = true;
                    ZettaEvent ev;
                    while (running && (ev = client.Read()) != null)
                    {
                        // Checked before the site filter, so QueueChanged events are dropped for
                        // every site.
                        if (ignoreQueueChanges && ev.Type == "QueueChanged")
                        {
                            continue;
                        }
                        Site site = client.Sites.FirstOrDefault(s => s.Id == ev.SiteId);
                        // An empty list passes every site; otherwise only listed Ids pass, e.g.
                        // with sites 1 and 3 listed an event of SiteId 2 is dropped.
                        if (myzettasites.Count > 0 && !myzettasites.Any(s => s.Id == ev.SiteId))
                        {
                            continue;
                        }
                        // When the site is not in client.Sites, Source is the id as text, e.g.
                        // "2".
                        Raise(ev.Json, site?.Name ?? ev.SiteId.ToString(), ev);
                    }
                }
                catch (Exception ex)
                {
                    if (running)
                    {
                        Engine.Logger?.Warn($"[LuaEngine] - Zetta {IPAddress}:{Port} - {ex.Message}");
                    }
                }
                finally
                {
                    client?.Dispose();
                }
                // Both a null Read and an exception after login count as a loss, but not an end
                // caused by Disconnect.
                if (running && loggedIn && AlertingEnabled)
                {
                    // Source here is the host address rather than a site, since the loss concerns
                    // the whole connection.
                    Raise("{\"Type\":\"ConnectionLost\"}", IPAddress, new ZettaEvent { Type = "ConnectionLost" });
                }
                // 50 waits of 100 ms make the 5 s reconnect delay, and checking running each time
                // lets Disconnect end the wait within 100 ms.
                for (int i = 0; i < 50 && running; i++)
                {
                    Thread.Sleep(100);
                }
            }
        }

        private void Raise(string json, string source, ZettaEvent ev)
        {
            if (LoggingEnabled)
            {
                Engine.Logger?.Info($"[LuaEngine] - Zetta RX {json}");
            }
            byte[] data = Encoding.UTF8.GetBytes(json);
            // Object carries only the event's Type, SiteId and site label; the full event reaches
            // scripts through Data as its JSON line.
            DataReceived?.Invoke(this, new DataReceivedEventArgs { Data = data, Length = data.Length, IP = IPAddress, Port = Port, Source = source, Object = new { ev.Type, ev.SiteId, Site = source } });
        }
    }
}
