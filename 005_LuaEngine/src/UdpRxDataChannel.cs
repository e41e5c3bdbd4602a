/*
 * Connect binds one UdpClient on every local IPv4 address, reads the actual port back and starts a
 * background thread that blocks in Receive and raises DataReceived once per datagram, with the
 * sender's address and port. Disconnect clears running and closes the socket, which makes the
 * blocked Receive throw and ends the thread; an error at any other time is logged and also ends
 * the thread, leaving IsConnected false.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace LuaEngine
{
    /// <summary>
    /// Listens on a UDP port and passes every datagram to the scripts. Port 0 takes a free port
    /// and Port then tells which.
    /// </summary>
    public class UdpRxDataChannel : IDataChannelReceive
    {
        public string Name { get; set; } = "UDP";
        public int Id { get; set; } = -1;
        public int Port { get; set; }
        public bool Enabled { get; set; } = true;
        public bool LoggingEnabled { get; set; }
        public string Type => "udp";
        public bool IsConnected => running;

        public event EventHandler<DataReceivedEventArgs> DataReceived;

        private UdpClient udp;
        private volatile bool running;

        public UdpRxDataChannel() { }

        public UdpRxDataChannel(int port)
        {
            Port = port;
        }

        public void Connect()
        {
            if (running || !Enabled)
            {
                return;
            }
            udp = new UdpClient();
            // Set before Bind, where it takes effect, so the port can be bound even if another
            // socket already uses it.
            udp.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, true);
            udp.Client.Bind(new IPEndPoint(System.Net.IPAddress.Any, Port));
            // With Port 0 the system picks a free port; this reads it back so Port, the thread
            // name and the logs show it.
            Port = ((IPEndPoint)udp.Client.LocalEndPoint).Port;
            running = true;
            new Thread(Run) { IsBackground = true, Name = "UDP rx " + Port }.Start();
        }

        public void Disconnect()
        {
            running = false;
            udp?.Close();
        }

        private void Run()
        {
            try
            {
                while (running)
                {
                    var from = new IPEndPoint(System.Net.IPAddress.Any, 0);
                    // Each call returns exactly one whole datagram in a new array, so no copy is
                    // needed and Length is its size; from is filled with the sender.
                    byte[] data = udp.Receive(ref from);
                    string ip = from.Address.ToString();
                    if (LoggingEnabled)
                    {
                        Engine.Logger?.Info($"[LuaEngine] - UDP {Port} RX from {ip}: {Encoding.UTF8.GetString(data)}");
                    }
                    DataReceived?.Invoke(this, new DataReceivedEventArgs { Data = data, Length = data.Length, IP = ip, Port = from.Port, Source = ip, Object = new { Sender = ip, Port = from.Port } });
                }
            }
            catch (Exception ex)
            {
                if (running)
                {
                    Engine.Logger?.Warn($"[LuaEngine] - UDP {Port} - {ex.Message}");
                }
            }
            // Reset on any exit so IsConnected reports false and Connect can start a new socket.
            running = false;
        }
    }
}
