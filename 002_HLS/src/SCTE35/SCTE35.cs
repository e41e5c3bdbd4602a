using System;
using System.Linq;
using System.Text;

namespace HLS.SCTE35
{
    /// <summary>
    /// Represents a component for a SCTE-35 splice command.
    /// </summary>
    public class SpliceInsertComponent
    {
        /// <summary>
        /// Gets or sets the tag for the component.
        /// </summary>
        public uint Tag { get; set; }
        /// <summary>
        /// Gets or sets the splice time for the component.
        /// </summary>
        public SpliceTime SpliceTime { get; set; }
    }

    /// <summary>
    /// Represents a component for a SCTE-35 splice schedule.
    /// </summary>
    public class SpliceScheduleComponent
    {
        /// <summary>
        /// Gets or sets the component tag.
        /// </summary>
        public byte ComponentTag { get; set;  }
        /// <summary>
        /// Gets or sets the UTC splice time.
        /// </summary>
        public uint UTCSpliceTime { get; set; }
    }

    /// <summary>
    /// Represents a program event in a SCTE-35 splice schedule.
    /// </summary>
    public class SpliceScheduleEventProgram
    {
        public uint UTCSpliceTime { get; set; }
    }

    /// <summary>
    /// Represents a SCTE-35 splice request, including parameters such as event ID, cancel flag, duration, offset, and others.
    /// </summary>
    public class SpliceRequest
    {

        public uint EventId { get; set; }
        public bool Cancel { get; set; } = false;

        /// <summary>
        /// Gets or sets the duration, in seconds. A break duration is only included when positive.
        /// </summary>
        public double DurationSec { get; set; }
        /// <summary>
        /// Seconds from "now" (clip start). Positive = later, negative = earlier.
        /// </summary>
        public double OffsetSec { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether the operation is immediate.
        /// </summary>
        public bool Immediate { get; set; } = false;

        // --- message-level fields ---

        public bool OutOfNetwork { get; set; } = true;
        public DateTime SpliceUtc { get; set; } = DateTime.UtcNow;

        public ushort UniqueProgramId { get; set; } = 0;

        /// <summary>
        /// Gets or sets the avail number (placement opportunity).
        /// </summary>
        public byte AvailNum { get; set; } = 0;

        /// <summary>
        /// Gets or sets the number of avails expected.
        /// </summary>
        public byte AvailsExpected { get; set; } = 0;

        /// <summary>
        /// Indicates whether the schedule is an announcement (schedule only) or executed ‘on the fly’ (time signal).
        /// </summary>
        public bool IsAnnouncement { get; set; }

        // Used to change an existing schedule or cancel it
        public int Revision { get; set; } = 0;

        // 33-bit modulus (2^33)
        internal const ulong PtsModulus = 1UL << 33;

        /// <summary>
        /// ptsClockSec is the current clock in seconds; the splice time is this clock plus
        /// OffsetSec.
        /// </summary>
        public SpliceInfoSection Build(double ptsClockSec)
        {
            var section = new SpliceInfoSection
            {
                SpliceCommandType = SpliceCommand.SpliceInsertType,
                Tier = 0xFFF,
                PTSAdjustment = 0,
                SAPType = 3
            };

            var insert = new SpliceCommandInsert
            {
                SpliceEventID = EventId,
                SpliceEventCancelIndicator = Cancel
            };

            // A cancel message carries only the event id and the cancel indicator, so every other
            // field set on this request is ignored.
            if (!Cancel)
            {
                insert.OutOfNetworkIndicator = OutOfNetwork;
                insert.ProgramSpliceFlag = true;
                insert.SpliceImmediateFlag = Immediate;      // <- key: true => NO splice_time field
                insert.DurationFlag = DurationSec > 0;
                insert.EventIdComplianceflag = true;

                // Break length is in 90 kHz ticks, so 30 s becomes 2,700,000 ticks.
                if (insert.DurationFlag)
                    insert.BreakDuration = new BreakDuration((ulong)Math.Round(DurationSec * 90000.0), true);

                // Without a splice time, the message takes effect as soon as it is received.
                if (!Immediate)
                {
                    // Only include splice_time (and offset) for delayed / "timed" signals
                    insert.SpliceTime = new SpliceTime
                    {
                        TimeSpecifiedFlag = true,
                        PTSTime = PtsFromSeconds(ptsClockSec + OffsetSec)
                    };
                }

                insert.UniqueProgramID = UniqueProgramId;
                insert.AvailNum = AvailNum;
                insert.AvailsExpected = AvailsExpected;
            }

            section.SpliceCommand = insert;
            return section.Seal();
        }

        /// <summary>
        /// Works on a clone so that this request's Immediate and OffsetSec stay unchanged. The
        /// clock argument of 0 is never read, because Immediate skips the splice time.
        /// </summary>
        public SpliceInfoSection BuildTimeless() 
        {
            var c = this.Clone();
            c.Immediate = true;
            c.OffsetSec = 0;
            return c.Build(0);
        }

        public SpliceRequest Clone()
        {
            return (SpliceRequest)MemberwiseClone();   // shallow copy of all fields
        }

        /// <summary>
        /// The new request keeps this one's EventId, so it withdraws the same event. Cancel makes
        /// Build ignore every other field.
        /// </summary>
        public SpliceRequest ToCancel()
        {
            return new SpliceRequest
            {
                EventId = this.EventId,
                Cancel = true,
                OffsetSec = 0,
                DurationSec = 0,
                AvailNum = 0,
                AvailsExpected = 0,

                UniqueProgramId = 0,
                SpliceUtc = DateTime.UtcNow,
                Revision = this.Revision, // Its cancel message for the same request, so revision is same
                IsAnnouncement = this.IsAnnouncement // Same request, so same announcement status
            };
        }

        /// <summary>
        /// Negative times clamp to 0 rather than wrapping backwards. For example, 100 s gives
        /// 9,000,000 ticks. Values wrap at 2^33 ticks, which is about 95,443.7 s.
        /// </summary>
        public static ulong PtsFromSeconds(double seconds)
        {
            if (seconds < 0) seconds = 0;
            ulong pts = (ulong)Math.Round(seconds * 90000.0);
            return pts % PtsModulus;   // wrap into 33-bit space
        }

        /// <summary>
        /// Writes two uppercase digits per byte, using invariant culture so the output does not
        /// depend on locale. For example, {0x0A, 0xFF} gives "0x0AFF", and an empty array gives
        /// "0x".
        /// </summary>
        public static string ToHex(byte[] bytes)
        {
            var sb = new StringBuilder(2 + bytes.Length * 2);
            sb.Append("0x");
            foreach (var b in bytes)
                sb.Append(b.ToString("X2", System.Globalization.CultureInfo.InvariantCulture));
            return sb.ToString();
        }
    }

    /// <summary>
    /// Represents the time information for a SCTE-35 splice command.
    /// </summary>
    public class SpliceTime
    {
        public bool TimeSpecifiedFlag { get; set; }
        public ulong? PTSTime { get; set; }   // 33-bit, 90kHz ticks
    }
}
