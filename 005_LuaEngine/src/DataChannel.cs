using System;
using Newtonsoft.Json;

namespace LuaEngine
{
    /// <summary>
    /// A connection the Engine gets data from. Type names the kind ("udp", "tcpServer",
    /// "tcpClient", "axia", "eventTimer", "fileWatcher", "zettaClient", "httpServer").
    /// </summary>
    public interface IDataChannel
    {
        string Name { get; set; }
        bool IsConnected { get; }
        void Connect();
        void Disconnect();
        int Port { get; set; }
        string Type { get; }
        int Id { get; set; }
        bool LoggingEnabled { get; set; }
    }

    public interface IDataChannelReceive : IDataChannel
    {
        event EventHandler<DataReceivedEventArgs> DataReceived;
    }

    public class DataReceivedEventArgs : EventArgs
    {
        /// <summary>The received bytes; only the first Length are valid.</summary>
        public byte[] Data { get; set; } = new byte[0];
        public int Length { get; set; }
        /// <summary>Address of the sender.</summary>
        public string IP { get; set; }
        public int Port { get; set; }
        /// <summary>Where the data came from, as the receiver names it.</summary>
        public string Source { get; set; }
        /// <summary>
        /// The receiver's own object for this data (for Axia a List of ResponseObject). Left out
        /// when the event is flattened to a string dictionary for UTF-8 scripts.
        /// </summary>
        [JsonIgnore]
        public object Object { get; set; }
    }

    public class LiveLogEventArgs : EventArgs
    {
        public string DataReceivedString { get; set; }
        public int DataChannelId { get; set; }
        public string DataChannelName { get; set; }
        public string Source { get; set; }
    }

    public class EmailEventArgs : EventArgs
    {
        public string Subject { get; set; }
        public string MessageBody { get; set; }
        public string ToAddress { get; set; }
    }
}
