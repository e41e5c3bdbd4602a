using System;

namespace HLS
{
    /// <summary>
    /// A splice event waiting to be announced and fired.
    /// </summary>
    public class ScheduledSplice
    {
        public uint EventId { get; set; }

        public DateTime StartUtc { get; set; }

        public double DurationSec { get; set; }

        /// <summary>When the announcement is due; null = announce at once.</summary>
        public DateTime? AnnounceUtc { get; set; }

        public bool Announced { get; set; }

        public DateTime? AnnouncedUtc { get; set; }

        public bool Fired { get; set; }

        public int Revision { get; set; }

        public byte AvailNum { get; set; }

        public ushort UniqueProgramId { get; set; }

        /// <summary>Seconds from now until the splice starts (negative once it has passed).</summary>
        public double SecondsUntil => (StartUtc - DateTime.UtcNow).TotalSeconds;

        public bool AnnouncementDue(DateTime nowUtc)
        {
            // Once announced, the splice is never due again.
            if (Announced) return false;
            if (AnnounceUtc.HasValue) return nowUtc >= AnnounceUtc.Value;
            // With no AnnounceUtc the announcement is due immediately.
            return true;
        }

        public DateTime CreatedUtc { get; set; } = DateTime.UtcNow;

        public DateTime UpdatedUtc { get; set; } = DateTime.UtcNow;
    }
}
