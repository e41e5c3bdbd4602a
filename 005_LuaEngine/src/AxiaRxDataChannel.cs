/*
 * Connect starts a background thread that runs Run. Run loops: it connects over TCP, sends the
 * login and subscription commands, and hands each line to Received. Received parses the line with
 * ResponseObject.Parse, stores it in GPIs, GPOs or GPOSubscriptions by its Command, and raises
 * DataReceived. Disconnect clears running and closes the client. This ends the blocked read and
 * stops the loop at its next check.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using Newtonsoft.Json;

namespace LuaEngine
{
    /// <summary>
    /// One line from an Axia node in LWRP, e.g. GPI 1 hlhhh, GPO 2 lhhhh or
    /// CFG GPO 3 SRCA:"239.192.0.3". Pins holds the five pins, true for high.
    /// </summary>
    public class ResponseObject
    {
        public string Command { get; set; }
        public int Port { get; set; }
        public bool[] Pins { get; set; }
        public string address { get; set; }
        public string Raw { get; set; }

        /// <summary>
        /// Captures the quoted text after SRCA:, in any letter case, even when it contains spaces.
        /// </summary>
        private static readonly Regex srca = new Regex("SRCA:\"([^\"]*)\"", RegexOptions.IgnoreCase);

        /// <summary>Null for a line that is not GPI, GPO or CFG GPO.</summary>
        public static ResponseObject Parse(string line)
        {
            // For example, CFG GPO 3 SRCA:"x" splits into CFG, GPO, 3 and the SRCA token, so
            // commandIndex is 1.
            string[] parts = line.Trim().Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries);
            int commandIndex = parts.Length > 1 && parts[0].Equals("CFG", StringComparison.OrdinalIgnoreCase) ? 1 : 0;
            // A line needs a command and a numeric port. GPI alone or GPI x gives null.
            if (parts.Length < commandIndex + 2 || !int.TryParse(parts[commandIndex + 1], out int port))
            {
                return null;
            }
            string command = parts[commandIndex].ToUpperInvariant();
            if (command != "GPI" && command != "GPO")
            {
                return null;
            }
            // Config lines get the command "CFG GPO" or "CFG GPI". Received sends both of these to
            // GPOSubscriptions.
            var response = new ResponseObject { Command = (commandIndex == 1 ? "CFG " : "") + command, Port = port, Raw = line.Trim() };
            if (commandIndex == 1)
            {
                Match m = srca.Match(line);
                // The pattern is searched in the whole line, not in the split parts. A missing
                // SRCA gives "".
                response.address = m.Success ? m.Groups[1].Value : "";
            }
            else if (parts.Length > 2)
            {
                // The pin count follows the token's length. For example, hlhhh gives true, false,
                // true, true, true, and any character other than h is false. With no third token,
                // Pins stays null.
                response.Pins = new bool[parts[2].Length];
                for (int i = 0; i < parts[2].Length; i++)
                {
                    response.Pins[i] = char.ToLowerInvariant(parts[2][i]) == 'h';
                }
            }
            return response;
        }
    }

    /// <summary>
    /// LWRP client of an Axia node: keeps the node's GPI and GPO states and GPO sources, and
    /// passes every GPI/GPO line to the scripts as a List of ResponseObject.
    /// </summary>
    public class AxiaRxDataChannel : IDataChannelReceive
    {
        public string Name { get; set; } = "Axia";
        public int Id { get; set; } = -1;
        public string IPAddress { get; set; }
        public int Port { get; set; } = 93;
        public bool LoggingEnabled { get; set; }
        public string Type => "axia";
        public bool IsConnected => client?.Client?.Connected ?? false; // a failed connect drops the socket

        [JsonIgnore]
        public ConcurrentDictionary<int, ResponseObject> GPIs { get; } = new ConcurrentDictionary<int, ResponseObject>();
        [JsonIgnore]
        public ConcurrentDictionary<int, ResponseObject> GPOs { get; } = new ConcurrentDictionary<int, ResponseObject>();
        [JsonIgnore]
        public ConcurrentDictionary<int, ResponseObject> GPOSubscriptions { get; } = new ConcurrentDictionary<int, ResponseObject>();

        public event EventHandler<DataReceivedEventArgs> DataReceived;

        private TcpClient client;
        private Thread worker;
        private volatile bool running;

        public AxiaRxDataChannel() { }

        public AxiaRxDataChannel(string ipAddress, int port = 93)
        {
            IPAddress = ipAddress;
            Port = port;
        }

        public void Connect()
        {
            // A Connect while the loop is already running does nothing.
            if (running)
            {
                return;
            }
            running = true;
            worker = new Thread(Run) { IsBackground = true, Name = "Axia LWRP " + IPAddress };
            worker.Start();
        }

        public void Disconnect()
        {
            // With running false, the exception from the closed socket is not logged, and the loop
            // exits.
            running = false;
            client?.Close();
        }

        /// <summary>Connects, asks for the states and for their changes, and reconnects after 5 s on loss.</summary>
        private void Run()
        {
            while (running)
            {
                try
                {
                    // A new TcpClient is made on each attempt, because a closed one cannot connect
                    // again.
                    client = new TcpClient();
                    client.Connect(IPAddress, Port);
                    NetworkStream stream = client.GetStream();
                    // Logs in, subscribes to GPI and GPO changes, then asks for the current states
                    // and GPO sources.
                    byte[] hello = Encoding.ASCII.GetBytes("LOGIN\r\nADD GPI\r\nADD GPO\r\nGPI\r\nGPO\r\nCFG GPO\r\n");
                    stream.Write(hello, 0, hello.Length);
                    // Disposing the reader also closes the network stream.
                    using (var reader = new StreamReader(stream, Encoding.ASCII))
                    {
                        string line;
                        while (running && (line = reader.ReadLine()) != null)
                        {
                            Received(line);
                        }
                    }
                }
                catch (Exception ex)
                {
                    if (running)
                    {
                        Engine.Logger?.Warn($"[LuaEngine] - Axia {IPAddress}:{Port} - {ex.Message}");
                    }
                }
                finally
                {
                    client?.Close();
                }
                // 50 sleeps of 100 ms give the 5 s wait, and running is checked between sleeps so
                // a Disconnect is seen within about 100 ms.
                for (int i = 0; i < 50 && running; i++)
                {
                    Thread.Sleep(100);
                }
            }
        }

        private void Received(string line)
        {
            if (LoggingEnabled)
            {
                Engine.Logger?.Info($"[LuaEngine] - Axia RX {line}");
            }
            ResponseObject response = ResponseObject.Parse(line);
            if (response == null)
            {
                return;
            }
            switch (response.Command)
            {
                // The newest line for a port replaces the earlier one.
                case "GPI": GPIs[response.Port] = response; break;
                case "GPO": GPOs[response.Port] = response; break;
                default: GPOSubscriptions[response.Port] = response; break;
            }
            // The event carries the untrimmed line as UTF-8 bytes, while Raw holds the trimmed
            // text.
            byte[] data = Encoding.UTF8.GetBytes(line);
            DataReceived?.Invoke(this, new DataReceivedEventArgs
            {
                Data = data,
                Length = data.Length,
                IP = IPAddress,
                Port = Port,
                Source = IPAddress,
                Object = new List<ResponseObject> { response }
            });
        }
    }
}
