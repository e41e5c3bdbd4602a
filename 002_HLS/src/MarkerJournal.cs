using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Newtonsoft.Json;

namespace HLS
{
    /// <summary>
    /// A single event-marker emission, as journaled.
    ///
    /// Plain <c>#EXT-X-DATERANGE</c> markers carry only a wall-clock time
    /// and a duration. SCTE-35 cues additionally carry the signalled splice
    /// time and base64 cue bytes.
    /// </summary>
    public class MarkerEvent
    {
        /// <summary>Wall-clock time of the marker (UTC).</summary>
        public DateTime Utc { get; set; }

        /// <summary>Marker kind.</summary>
        public string Type { get; set; }

        /// <summary>Duration in seconds (0 if unspecified).</summary>
        public double DurationSec { get; set; }

        /// <summary>Base64 of the raw SCTE-35 section, when this event came from an SCTE-35 cue; null otherwise.</summary>
        public string Scte35Base64 { get; set; }

        /// <summary>
        /// SCTE-35 splice_event_id, widened to a signed 64-bit value.
        /// </summary>
        public long EventId { get; set; }

        /// <summary>
        /// Signalled splice time (UTC) of an SCTE-35 event. Null for plain DATERANGE markers.
        /// </summary>
        public DateTime? SpliceUtc { get; set; }

        /// <summary>
        /// Which revision of the event's data this journal entry reflects.
        /// </summary>
        public int Revision { get; set; }
    }

    /// <summary>
    /// Persists emitted event markers as a daily NDJSON journal, mirroring
    /// <see cref="SegmentJournal"/>: one JSON <see cref="MarkerEvent"/> per
    /// line, appended as each event is delivered. Markers are not
    /// per-rendition, so a single day-file is shared.
    /// </summary>
    public class MarkerJournal
    {
        /// <summary>
        /// The day is the part after the last '-' in the name, read by TryParseDay.
        /// </summary>
        private const string FilePrefix = "markers-";

        private readonly string _dir;
        /// <summary>
        /// Serializes appends, loads and prunes within this instance only.
        /// </summary>
        private readonly object _lock = new object();

        public MarkerJournal(string directory)
        {
            _dir = directory;
            Directory.CreateDirectory(_dir);
        }

        private string FileForDay(DateTime utcDay)
            => Path.Combine(_dir, FilePrefix + utcDay.ToString("yyyyMMdd", CultureInfo.InvariantCulture) + ".ndjson");

        public void Append(MarkerEvent ev)
        {
            if (ev == null) return;
            try
            {
                string json = JsonConvert.SerializeObject(ev);
                lock (_lock)
                {
                    // The file is picked by the marker's own Utc day, not the append day, so a
                    // marker dated earlier or later goes into that day's file.
                    File.AppendAllText(FileForDay(ev.Utc.Date), json + "\n");
                }
            }
            catch (Exception ex)
            {
                // A failed append is logged and the marker is not journaled; the caller is not
                // told.
                HLSPackager.Logger?.Error($"[MarkerJournal] - append failed: {ex.Message}");
            }
        }

        /// <summary>
        /// Loads journaled markers younger than the retention window, OLDEST
        /// FIRST, merging every per-day file. Unparseable lines are skipped.
        /// </summary>
        public List<MarkerEvent> Load(TimeSpan retention)
        {
            var all = new List<MarkerEvent>();
            // Unlike Prune, this cutoff is exact to the moment and is tested on each marker's own
            // Utc, so markers in a day file that is still kept can be filtered out.
            DateTime cutoff = DateTime.UtcNow - retention;
            lock (_lock)
            {
                if (!Directory.Exists(_dir)) return all;
                foreach (string file in Directory.GetFiles(_dir, FilePrefix + "*.ndjson"))
                {
                    string[] lines;
                    try { lines = File.ReadAllLines(file); }
                    catch (Exception ex)
                    {
                        HLSPackager.Logger?.Error($"[MarkerJournal] - read failed {file}: {ex.Message}");
                        continue;
                    }
                    foreach (var line in lines)
                    {
                        if (string.IsNullOrWhiteSpace(line)) continue;
                        try
                        {
                            var m = JsonConvert.DeserializeObject<MarkerEvent>(line);
                            // A line that deserializes to null is skipped like a corrupt one.
                            if (m != null && m.Utc >= cutoff) all.Add(m);
                        }
                        catch { /* skip corrupt line */ }
                    }
                }
            }
            // Markers from every day file are merged and sorted by time; repeated entries, such as
            // later revisions of one event, are all kept.
            return all.OrderBy(e => e.Utc).ToList();
        }

        /// <summary>
        /// Deletes journal files for days older than (today - retention).
        /// </summary>
        public void Prune(TimeSpan retention)
        {
            // The cutoff is truncated to a whole day, so a file is removed only when its entire
            // day is older than the retention.
            DateTime cutoffDay = (DateTime.UtcNow - retention).Date;
            lock (_lock)
            {
                if (!Directory.Exists(_dir)) return;
                foreach (string file in Directory.GetFiles(_dir, FilePrefix + "*.ndjson"))
                {
                    // Files whose names do not end in a yyyyMMdd day are never deleted.
                    if (!TryParseDay(file, out DateTime day)) continue;
                    if (day < cutoffDay)
                    {
                        try { File.Delete(file); }
                        catch (Exception ex) { HLSPackager.Logger?.Error($"[MarkerJournal] - prune failed {file}: {ex.Message}"); }
                    }
                }
            }
        }

        private static bool TryParseDay(string path, out DateTime day)
        {
            day = default;
            string stem = Path.GetFileNameWithoutExtension(path);
            int dash = stem.LastIndexOf('-');
            // Rejects a name with no '-' or one ending in '-'.
            if (dash < 0 || dash + 1 >= stem.Length) return false;
            string d = stem.Substring(dash + 1);
            return DateTime.TryParseExact(d, "yyyyMMdd", CultureInfo.InvariantCulture,
                DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out day);
        }
    }
}
