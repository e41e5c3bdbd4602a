namespace LuaEngine
{
    /// <summary>
    /// The kind of data a script's function is called with (see Engine.Rx_DataReceived).
    /// </summary>
    public enum AvailableCallbacks
    {
        DataReceivedBytes,
        DataReceivedJson,
        DataReceivedXml,
        DataReceivedUtf8,
        AxiaDataReceived
    }

    /// <summary>
    /// One Lua script held by the Engine: its chunk defines the global FunctionName, which is
    /// called for data from the receiver DataReceiverId (-1: every receiver).
    /// </summary>
    public class ScriptState
    {
        public int Id { get; set; } = -1;
        public string Name { get; set; }
        public string FunctionName { get; set; }
        public string Script { get; set; }
        public bool Enabled { get; set; } = true;
        public int DataReceiverId { get; set; } = -1;
        public AvailableCallbacks Callback { get; set; } = AvailableCallbacks.DataReceivedUtf8;
    }
}
