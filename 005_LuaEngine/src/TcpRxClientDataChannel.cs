/*
 * Connect starts one background thread that loops: open a new TcpClient, write InitMsg, optionally
 * start a timer that writes KeepAliveMsg, then raise DataReceived with a copy of each block of up
 * to 8192 bytes until the peer closes, an error occurs or Disconnect clears running. After each
 * pass the timer and socket are closed and the thread waits up to 5 s before trying again.
 * Disconnect only clears the flag and closes the current timer and socket, which unblocks the read
 * so the thread ends by itself.
 */
using System;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace LuaEngine
{
    /// <summary>
    /// TCP client of IPAddress:Port: sends InitMsg on every connect, KeepAliveMsg every
    /// KeepAliveInterval ms when KeepAliveEnabled, passes every block read to the scripts, and
    /// reconnects 5 s after a loss.
    /// </summary>
    public class TcpRxClientDataChannel : IDataChannelReceive
    {
        public string Name { get; set; } = "TCP Client";
        public int Id { get; set; } = -1;
        public string IPAddress { get; set; } = "";
        public int Port { get; set; }
        public bool Enabled { get; set; } = true;
        public bool LoggingEnabled { get; set; }
        public string InitMsg { get; set; } = "";
        public bool KeepAliveEnabled { get; set; }
        public string KeepAliveMsg { get; set; } = "";
        public int KeepAliveInterval { get; set; } = 30000;
        public string Type => "tcpClient";
        public bool IsConnected => client?.Client?.Connected ?? false; // a failed connect drops the socket

        public event EventHandler<DataReceivedEventArgs> DataReceived;

        private TcpClient client;
        private Timer keepAlive;
        /// <summary>
        /// Written by Connect and Disconnect on the caller's thread and read by the Run thread, so
        /// volatile makes each change visible to the loop.
        /// </summary>
        private volatile bool running;

        public TcpRxClientDataChannel() { }

        public TcpRxClientDataChannel(string ipAddress, int port)
        {
            IPAddress = ipAddress;
            Port = port;
        }

        public void Connect()
        {
            if (running || !Enabled)
            {
                return;
            }
            // Set before the thread starts, so a second Connect right after the first returns
            // instead of starting a second reader.
            running = true;
            new Thread(Run) { IsBackground = true, Name = "TCP rx client " + IPAddress + ":" + Port }.Start();
        }

        public void Disconnect()
        {
            running = false;
            keepAlive?.Dispose();
            // Closing the socket makes a blocked Read throw; since running is already false, Run
            // logs nothing and leaves its loop.
            client?.Close();
        }

        private void Run()
        {
            while (running)
            {
                try
                {
                    // A new TcpClient is made for each pass because a closed one cannot connect
                    // again.
                    client = new TcpClient();
                    client.Connect(IPAddress, Port);
                    NetworkStream stream = client.GetStream();
                    Send(stream, InitMsg);
                    if (KeepAliveEnabled && KeepAliveInterval > 0)
                    {
                        // First send comes one interval after connecting, then every interval:
                        // with 30000 ms, at 30 s, 60 s and so on, on a pool thread.
                        keepAlive = new Timer(_ => Send(stream, KeepAliveMsg), null, KeepAliveInterval, KeepAliveInterval);
                    }
                    byte[] buffer = new byte[8192];
                    int count;
                    // A Read of 0 bytes means the peer closed the connection; the pass ends and
                    // the reconnect wait follows.
                    while (running && (count = stream.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        // Each event gets its own array because buffer is overwritten by the next
                        // Read.
                        byte[] data = new byte[count];
                        Array.Copy(buffer, data, count);
                        if (LoggingEnabled)
                        {
                            Engine.Logger?.Info($"[LuaEngine] - TCP client {IPAddress}:{Port} RX: {Encoding.UTF8.GetString(data)}");
                        }
                        DataReceived?.Invoke(this, new DataReceivedEventArgs { Data = data, Length = count, IP = IPAddress, Port = Port, Source = IPAddress, Object = new { Sender = IPAddress, Port } });
                    }
                }
                catch (Exception ex)
                {
                    // Exceptions after Disconnect are expected from the closed socket and are not
                    // logged.
                    if (running)
                    {
                        Engine.Logger?.Warn($"[LuaEngine] - TCP client {IPAddress}:{Port} - {ex.Message}");
                    }
                }
                finally
                {
                    keepAlive?.Dispose();
                    client?.Close();
                }
                // 50 waits of 100 ms make the 5 s reconnect delay, and checking running each time
                // lets Disconnect end the wait within 100 ms.
                for (int i = 0; i < 50 && running; i++)
                {
                    Thread.Sleep(100);
                }
            }
        }

        private void Send(NetworkStream stream, string message)
        {
            // Empty InitMsg or KeepAliveMsg sends nothing, which turns that message off.
            if (string.IsNullOrEmpty(message))
            {
                return;
            }
            try
            {
                byte[] bytes = Encoding.UTF8.GetBytes(message);
                // The keep-alive timer and the read thread can both write, so the lock keeps their
                // messages from interleaving.
                lock (stream)
                {
                    stream.Write(bytes, 0, bytes.Length);
                }
            }
            catch (Exception ex)
            {
                // A failed send is only logged; the read loop is what notices a lost connection.
                Engine.Logger?.Warn($"[LuaEngine] - TCP client {IPAddress}:{Port} send - {ex.Message}");
            }
        }
    }
}
