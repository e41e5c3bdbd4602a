/*
 * Checks that TimeLimitedQueue, reading each item's time through the selector, drops items older
 * than DaysToKeep on Enqueue.
 */
using System;
using CleanStreamPrototypes;
using Xunit;

namespace CleanStream.Tests.Prototypes
{
    public class TimeLimitedQueueTests
    {
        // The packagers' metadata history forgets entries older than DaysToKeep as new ones come.
        [Fact]
        public void DropsItemsOlderThanDaysToKeepOnEnqueue()
        {
            var history = new TimeLimitedQueue<Tuple<DateTime, string>>(7, t => t.Item1);
            history.Enqueue(Tuple.Create(DateTime.Now.AddDays(-8), "old"));
            history.Enqueue(Tuple.Create(DateTime.Now.AddDays(-6), "kept"));
            history.Enqueue(Tuple.Create(DateTime.Now, "new"));
            // The entry from eight days ago is past the seven-day limit, so two of three remain.
            Assert.Equal(2, history.Count);

            history.DaysToKeep = 1;
            // With DaysToKeep lowered to 1, this Enqueue drops the six-day-old "kept"; "new" stays
            // at the head, so order is first in, first out.
            history.Enqueue(Tuple.Create(DateTime.Now, "newer"));
            Assert.Equal(2, history.Count);
            Assert.Equal("new", history.Dequeue().Item2);
        }
    }
}
