using System;
using System.Text;
using System.Threading;

namespace LuaEngine
{
    /// <summary>
    /// Raises an event every Time while connected; the scripts bound to it run each time
    /// (see the "eventTimer" dispatch in Engine). Data is the time of the tick (ISO 8601).
    /// </summary>
    public class LuaTimer : IDataChannelReceive
    {
        public string Name { get; set; } = "EventTimer: Timer";
        public int Id { get; set; } = -1;
        public int Port { get; set; }
        public TimeSpan Time { get; set; } = TimeSpan.FromMinutes(1);
        public bool Enabled { get; set; } = true;
        public bool LoggingEnabled { get; set; }
        public string Type => "eventTimer";
        public bool IsConnected => timer != null;

        public event EventHandler<DataReceivedEventArgs> DataReceived;

        private Timer timer;

        public LuaTimer() { }

        /// <summary>The name is shown as "EventTimer: name" (SaveSettings takes the prefix off again).</summary>
        public LuaTimer(string name, TimeSpan time)
        {
            Name = name.StartsWith("EventTimer: ") ? name : "EventTimer: " + name;
            Time = time;
        }

        public void Connect()
        {
            if (timer != null || !Enabled || Time <= TimeSpan.Zero)
            {
                return;
            }
            timer = new Timer(Tick, null, Time, Time);
        }

        public void Disconnect()
        {
            timer?.Dispose();
            timer = null;
        }

        private void Tick(object state)
        {
            string now = DateTime.Now.ToString("o");
            if (LoggingEnabled)
            {
                Engine.Logger?.Info($"[LuaEngine] - {Name} tick {now}");
            }
            byte[] data = Encoding.UTF8.GetBytes(now);
            DataReceived?.Invoke(this, new DataReceivedEventArgs { Data = data, Length = data.Length, IP = "", Port = Port, Source = Name, Object = new { Name, Time = now } });
        }
    }
}
