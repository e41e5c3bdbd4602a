using System;
using System.Collections.Generic;
using Newtonsoft.Json;
namespace HLS
{
    /// <summary>
    /// Configuration of one time-shifted manifest: the manifest serves content delayed by <see cref="Offset"/>
    /// (plus corrections), optionally limited to a window size, with the offset switched by calendar
    /// rules (<see cref="Schedules"/>).
    /// </summary>
    public class TimeShiftedManifestConfig
    {
        public string Name { get; set; }              // human-readable label for logs
        public TimeSpan Offset { get; set; }          // manifest's current/"active" offset

        /// <summary>
        /// Persistent extra manifest offset applied ON TOP of <see cref="Offset"/> (see <see cref="EffectiveOffset"/>).
        /// Default zero = no change. Negative values are legal; the effective offset is floored at zero.
        /// </summary>
        public TimeSpan OffsetCorrection { get; set; } = TimeSpan.Zero;

        /// <summary>
        /// Per-encoder corrections in seconds, keyed by the variant key. A variant with an entry uses it in place of
        /// <see cref="OffsetCorrection"/>; see <see cref="EffectiveOffsetFor"/>. Empty = every variant uses
        /// <see cref="OffsetCorrection"/>.
        /// </summary>
        public Dictionary<string, double> EncoderCorrectionsSeconds { get; set; } = new Dictionary<string, double>();

        /// <summary>
        /// This encoder's own manifest offset: <see cref="Offset"/> plus this encoder's value from
        /// <see cref="EncoderCorrectionsSeconds"/>, or plus <see cref="OffsetCorrection"/> when the variant has no
        /// entry - floored at zero exactly like <see cref="EffectiveOffset"/>.
        /// </summary>
        public TimeSpan EffectiveOffsetFor(string variantKey)
        {
	        var correction = OffsetCorrection;
	        // A per-variant entry replaces OffsetCorrection instead of adding to it. A null key or
	        // map falls back to OffsetCorrection.
	        if (variantKey != null && EncoderCorrectionsSeconds != null
	                               && EncoderCorrectionsSeconds.TryGetValue(variantKey, out var seconds))
		        correction = TimeSpan.FromSeconds(seconds);
	        var sum = Offset + correction;
	        // Example: an offset of 10 s with a correction of -15 s floors to 0, not -5 s.
	        return sum < TimeSpan.Zero ? TimeSpan.Zero : sum;
        }

        /// <summary>
        /// <see cref="Offset"/> plus <see cref="OffsetCorrection"/>, floored at zero.
        /// </summary>
        [JsonIgnore]
        public TimeSpan EffectiveOffset
        {
            get
            {
                var sum = Offset + OffsetCorrection;
                // Example: an offset of 30 s with a correction of -5 s gives 25 s; an offset of 3
                // s with a correction of -5 s gives 0.
                return sum < TimeSpan.Zero ? TimeSpan.Zero : sum;
            }
        }

        // The offset's WINDOW SIZE: the fixed duration of video this rendition's manifest covers.
        // -1 (default) = unbounded.
        public int WindowSize { get; set; } = -1;

        /// <summary>
        /// Calendar-anchored offset rules (see ManifestOffsetSchedule), e.g. "on the 3rd Sunday of April,
        /// offset=0". Empty by default - an empty list never fires.
        /// </summary>
        public List<ManifestOffsetSchedule> Schedules { get; set; } = new List<ManifestOffsetSchedule>();

        /// <summary>
        /// Which occurrence's OffsetSeconds <see cref="Offset"/> is currently applying, in the form
        /// <c>"yyyyMMdd'T'HHmm|offsetSeconds"</c> - empty until the first schedule-driven change fires.
        /// </summary>
        public string LastAppliedSchedule { get; set; } = "";

        /// <summary>
        /// Timezone id the <see cref="Schedules"/> rules' wall-clock moments are evaluated in. Empty (the default)
        /// = server-local wall-clock. An unresolvable id falls back to server-local rather than crashing
        /// (ManifestOffsetSchedule.ResolveZone).
        /// </summary>
        public string ScheduleTimeZoneId { get; set; } = "";

        /// <summary>
        /// Read-only preview of the next scheduled change - see <see cref="ManifestOffsetSchedule.TryGetNext"/>,
        /// with "now" read in the zone the schedules declare (<see cref="ScheduleTimeZoneId"/>). No schedules, no
        /// upcoming occurrence or any failure: null.
        /// </summary>
        public NextScheduleInfo NextScheduledChange
        {
            get
            {
                try
                {
                    if (Schedules == null || Schedules.Count == 0) return null;
                    // Reads the clock in the schedule's zone; an unknown zone id quietly falls
                    // back to server-local.
                    var nowLocal = ManifestOffsetSchedule.NowInZone(ScheduleTimeZoneId);
                    if (!ManifestOffsetSchedule.TryGetNext(Schedules, nowLocal, out var rule, out var occurrence)) return null;
                    return new NextScheduleInfo
                    {
                        NextLocal = occurrence.ToString("yyyy-MM-dd'T'HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture),
                        OffsetSeconds = rule.OffsetSeconds,
                        TimeZone = string.IsNullOrEmpty(ScheduleTimeZoneId) ? "server local" : ScheduleTimeZoneId,
                    };
                }
                catch { return null; }
            }
        }

        public TimeShiftedManifestConfig() { }

        public TimeShiftedManifestConfig(string name, TimeSpan offset, int windowSize = -1)
            : this(name, offset, windowSize, TimeSpan.Zero)
        {
        }

        // Kept as a separate overload so callers passing windowSize positionally to the three-argument constructor
        // keep their window size.
        public TimeShiftedManifestConfig(string name, TimeSpan offset, int windowSize, TimeSpan offsetCorrection)
        {
            Name = name;
            Offset = offset;
            WindowSize = windowSize;
            // The correction defaults to zero when callers use the three-argument form.
            OffsetCorrection = offsetCorrection;
        }
    }
}
