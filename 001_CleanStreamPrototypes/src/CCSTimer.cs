using System.Diagnostics;
using System.Threading;

namespace CCSTimer
{
    public delegate void TimerTickHandler();

    /// <summary>
    /// Raises TimerTick on its own background thread. Ticks are kept on a fixed grid from the
    /// start, so a late tick does not shift the ones after it, and ticks never overlap.
    /// </summary>
    public abstract class TimerBase
    {
        private Thread thread;
        private ManualResetEvent stopEvent;

        public event TimerTickHandler TimerTick;

        public bool IsRunning { get; private set; }

        protected void Begin(uint firstDelayMs, uint periodMs)
        {
            Stop();
            stopEvent = new ManualResetEvent(false);
            ManualResetEvent stop = stopEvent;
            IsRunning = true;
            thread = new Thread(() => Run(stop, firstDelayMs, periodMs)) { IsBackground = true, Name = GetType().Name };
            thread.Start();
        }

        private void Run(ManualResetEvent stop, uint firstDelayMs, uint periodMs)
        {
            Stopwatch clock = Stopwatch.StartNew();
            long due = firstDelayMs;
            while (true)
            {
                long wait = due - clock.ElapsedMilliseconds;
                if (stop.WaitOne(wait > 0 ? (int)wait : 0))
                    return;
                TimerTick?.Invoke();
                // A period of 0 fires once.
                if (periodMs == 0)
                {
                    IsRunning = false;
                    return;
                }
                due += periodMs;
            }
        }

        /// <summary>
        /// Waits for a tick in progress to end, unless called from the tick itself.
        /// </summary>
        public void Stop()
        {
            IsRunning = false;
            if (thread == null)
                return;
            stopEvent.Set();
            if (Thread.CurrentThread != thread)
                thread.Join();
            thread = null;
        }
    }

    /// <summary>
    /// Fires first after dueTime ms, then every period ms (0 = once).
    /// </summary>
    public class QueueTimer : TimerBase
    {
        public void Start(uint dueTime, uint period)
        {
            Begin(dueTime, period);
        }
    }

    /// <summary>
    /// Fires every delay ms. The resolution is accepted for the callers and not needed here.
    /// </summary>
    public class EventTimer : TimerBase
    {
        public void Start(uint delay, uint resolution)
        {
            Begin(delay, delay);
        }
    }
}
