/*
 * Connect binds a listener on every local IPv4 address and starts an accept thread; each accepted
 * client goes into the shared clients list and gets its own reader thread, which raises
 * DataReceived for every block of up to 8192 bytes with the client's address and port. A reader
 * removes and closes its client when the peer closes or a read fails. Disconnect stops the
 * listener, ending the accept loop, and closes every listed client, ending their readers. The list
 * is locked wherever it is touched, as the accept thread, the readers and Disconnect all change
 * it.
 */
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace LuaEngine
{
    /// <summary>
    /// Listens on a TCP port; each client is read on its own thread and every block read goes to
    /// the scripts. Port 0 takes a free port and Port then tells which.
    /// </summary>
    public class TcpRxServerDataChannel : IDataChannelReceive
    {
        public string Name { get; set; } = "TCP Server";
        public int Id { get; set; } = -1;
        public int Port { get; set; }
        public bool Enabled { get; set; } = true;
        public bool LoggingEnabled { get; set; }
        public string Type => "tcpServer";
        /// <summary>
        /// True from a successful Connect until the accept loop ends, whether by Disconnect or by a
        /// listener error.
        /// </summary>
        public bool IsConnected => running;

        public event EventHandler<DataReceivedEventArgs> DataReceived;

        private TcpListener listener;
        private readonly List<TcpClient> clients = new List<TcpClient>();
        private volatile bool running;

        public TcpRxServerDataChannel() { }

        public TcpRxServerDataChannel(int port)
        {
            Port = port;
        }

        public void Connect()
        {
            if (running || !Enabled)
            {
                return;
            }
            listener = new TcpListener(System.Net.IPAddress.Any, Port);
            // If Start throws, running stays false, so a later Connect can try again.
            listener.Start();
            // With Port 0 the system picks a free port, and this reads it back so Port and the
            // thread name show the real number.
            Port = ((IPEndPoint)listener.LocalEndpoint).Port;
            running = true;
            new Thread(Accept) { IsBackground = true, Name = "TCP rx server " + Port }.Start();
        }

        public void Disconnect()
        {
            running = false;
            // Stopping the listener makes the blocked AcceptTcpClient throw; running is already
            // false, so nothing is logged.
            listener?.Stop();
            lock (clients)
            {
                // Closing each client makes its reader's Read throw; the reader then calls Remove
                // on the cleared list, which finds nothing and does no harm.
                clients.ForEach(c => c.Close());
                clients.Clear();
            }
        }

        private void Accept()
        {
            try
            {
                while (running)
                {
                    TcpClient client = listener.AcceptTcpClient();
                    lock (clients)
                    {
                        clients.Add(client);
                    }
                    // One thread per accepted client, with no limit on how many.
                    new Thread(() => Read(client)) { IsBackground = true }.Start();
                }
            }
            catch (Exception ex)
            {
                if (running)
                {
                    Engine.Logger?.Warn($"[LuaEngine] - TCP server {Port} - {ex.Message}");
                }
            }
            // Reset on every exit from the loop so IsConnected turns false and Connect can start
            // the server again.
            running = false;
        }

        private void Read(TcpClient client)
        {
            // The peer's address and port are taken once and used in every event and log line for
            // this client.
            var remote = (IPEndPoint)client.Client.RemoteEndPoint;
            string ip = remote.Address.ToString();
            byte[] buffer = new byte[8192];
            try
            {
                NetworkStream stream = client.GetStream();
                int count;
                // A Read of 0 bytes means the peer closed normally; the client is then removed
                // below just as after an error.
                while ((count = stream.Read(buffer, 0, buffer.Length)) > 0)
                {
                    byte[] data = new byte[count];
                    Array.Copy(buffer, data, count);
                    if (LoggingEnabled)
                    {
                        Engine.Logger?.Info($"[LuaEngine] - TCP server {Port} RX from {ip}: {Encoding.UTF8.GetString(data)}");
                    }
                    DataReceived?.Invoke(this, new DataReceivedEventArgs { Data = data, Length = count, IP = ip, Port = remote.Port, Source = ip, Object = new { Sender = ip, Port = remote.Port } });
                }
            }
            catch (Exception ex)
            {
                if (running)
                {
                    Engine.Logger?.Warn($"[LuaEngine] - TCP server {Port} client {ip} - {ex.Message}");
                }
            }
            lock (clients)
            {
                clients.Remove(client);
            }
            client.Close();
        }
    }
}
