// Stand-in for EmberLib's GlowListener (the Ember+ provider side): it listens on a TCP port,
// accepts Ember+ consumers and keeps them in ClientList until they close or the listener is
// disposed. It does not speak the Glow/BER protocol itself: UpdateParameter sends every consumer
// the parameter's path and new value as one text line, path=value.
using System;
using System.Collections.Generic;
using System.Net;
using System.Net.Sockets;
using System.Threading;

namespace EmberLib
{
    public class GlowListener : IDisposable
    {
        private readonly TcpListener _listener;
        private readonly Thread _acceptThread;
        private volatile bool _disposed;

        /// <summary>The consumers connected now.</summary>
        public List<TcpClient> ClientList { get; } = new List<TcpClient>();

        public int Port { get; }

        public GlowListener(int port)
        {
            _listener = new TcpListener(IPAddress.Any, port);
            _listener.Start();
            Port = ((IPEndPoint)_listener.LocalEndpoint).Port;
            _acceptThread = new Thread(AcceptLoop) { IsBackground = true, Name = "GlowListener" };
            _acceptThread.Start();
        }

        private void AcceptLoop()
        {
            while (!_disposed)
            {
                TcpClient client;
                try
                {
                    client = _listener.AcceptTcpClient();
                }
                catch (SocketException) { return; }
                catch (ObjectDisposedException) { return; }
                lock (ClientList) ClientList.Add(client);
                new Thread(() => ReadUntilClosed(client)) { IsBackground = true }.Start();
            }
        }

        // A consumer stays listed until its connection ends.
        private void ReadUntilClosed(TcpClient client)
        {
            var buffer = new byte[4096];
            try
            {
                var stream = client.GetStream();
                while (stream.Read(buffer, 0, buffer.Length) > 0) { }
            }
            catch (Exception) { }
            lock (ClientList) ClientList.Remove(client);
            client.Close();
        }

        /// <summary>Tells every connected consumer that the parameter at path now holds value.</summary>
        public void UpdateParameter(string path, object value)
        {
            byte[] line = System.Text.Encoding.UTF8.GetBytes(path + "=" + Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture) + "\n");
            lock (ClientList)
            {
                foreach (var c in ClientList)
                {
                    try
                    {
                        c.GetStream().Write(line, 0, line.Length);
                    }
                    catch (Exception) { }
                }
            }
        }

        public void Dispose()
        {
            if (_disposed) return;
            _disposed = true;
            _listener.Stop();
            lock (ClientList)
            {
                foreach (var c in ClientList) c.Close();
                ClientList.Clear();
            }
        }
    }
}
