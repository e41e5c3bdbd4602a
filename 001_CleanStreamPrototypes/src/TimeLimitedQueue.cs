using System;
using System.Collections.Generic;

namespace CleanStreamPrototypes
{
    /// <summary>
    /// A queue that forgets items older than DaysToKeep days. Each item's time comes from the
    /// function given to the constructor and is compared with local time; old items are dropped
    /// from the front whenever an item is added.
    /// </summary>
    public class TimeLimitedQueue<T>
    {
        private readonly Queue<T> items = new Queue<T>();
        private readonly Func<T, DateTime> timeOf;

        public int DaysToKeep { get; set; }

        public TimeLimitedQueue(int daysToKeep, Func<T, DateTime> timeOf)
        {
            DaysToKeep = daysToKeep;
            this.timeOf = timeOf;
        }

        public int Count
        {
            get { lock (items) return items.Count; }
        }

        public void Enqueue(T item)
        {
            lock (items)
            {
                items.Enqueue(item);
                DateTime cutoff = DateTime.Now.AddDays(-DaysToKeep);
                while (items.Count > 0 && timeOf(items.Peek()) < cutoff)
                    items.Dequeue();
            }
        }

        /// <summary>
        /// Throws InvalidOperationException when the queue is empty.
        /// </summary>
        public T Dequeue()
        {
            lock (items) return items.Dequeue();
        }
    }
}
