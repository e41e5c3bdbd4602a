using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using Newtonsoft.Json;

namespace HLS
{
    /// <summary>
    /// Persists packaged segment metadata per variant (rendition), so a catch-up (live-lag) request can reach back
    /// across the retention window without holding it all in memory.
    ///
    /// One NDJSON file per variant per UTC day: segments-&lt;variant&gt;-yyyyMMdd.ndjson, one JSON
    /// SegmentMetadata per line, appended as each segment is packaged. Files older than the retention are
    /// deleted by Prune. Journals written without the wall-clock field get their wall-clock times
    /// estimated on load - see EstimateLegacyWallClock.
    /// </summary>
    public class SegmentJournal
    {
        /// <summary>
        /// The trailing '-' in every name built from this prefix is what TryParseDay splits on to
        /// find the day.
        /// </summary>
        private const string FilePrefix = "segments-";

        private readonly string _dir;
        /// <summary>
        /// Sanitize maps '-' to '_', so the last '-' in a file name is always the one before the
        /// day and "-*" in the glob cannot match another variant whose key merely starts with this
        /// one.
        /// </summary>
        private readonly string _variantKey;   // already sanitized for filenames
        /// <summary>
        /// A per-file lag larger than this in either direction, e.g. from a file touched long after
        /// its last append, is dropped rather than used as an anchor.
        /// </summary>
        private const double MaxLegacyLagSeconds = 600d;
        private readonly object _lock = new object();

        public SegmentJournal(string directory, string variantKey)
        {
            _dir = directory;
            // A null or empty key becomes "default", so such instances share one set of files.
            _variantKey = Sanitize(variantKey);
            // Creates the directory if it is missing and does nothing if it already exists.
            Directory.CreateDirectory(_dir);
        }

        /// <summary>
        /// The day is formatted in the invariant culture, as Prune reads it back.
        /// </summary>
        private string FileForDay(DateTime utcDay)
            => Path.Combine(_dir, FilePrefix + _variantKey + "-" + utcDay.ToString("yyyyMMdd", CultureInfo.InvariantCulture) + ".ndjson");

        private string GlobPattern => FilePrefix + _variantKey + "-*.ndjson";

        public void Append(SegmentMetadata meta)
        {
            // A null entry is ignored rather than written as an empty line.
            if (meta == null) return;
            try
            {
                string json = JsonConvert.SerializeObject(meta);
                lock (_lock)
                {
                    // The file is picked by the entry's own CreatedAtUtc day, not the current day,
                    // so a segment stamped just before midnight goes into the earlier day's file.
                    // The lock only orders writers within this instance.
                    File.AppendAllText(FileForDay(meta.CreatedAtUtc.Date), json + "\n");
                }
            }
            catch (Exception ex)
            {
                // A failed append is logged and dropped; packaging carries on without that journal
                // line.
                HLSPackager.Logger?.Error($"[SegmentJournal] - {_variantKey} - append failed: {ex.Message}");
            }
        }

        // One journaled file's segment-lag estimate, matched against the overall lag curve; see EstimateLegacyWallClock.
        private class LegacyLagAnchor
        {
            public DateTime MediaUtc { get; set; }
            public double LagSeconds { get; set; }
        }

        /// <summary>
        /// Loads every journaled segment younger than the retention window, ordered by segment index, merging all
        /// per-day files for this variant. Unparseable lines are skipped.
        /// </summary>
        public List<SegmentMetadata> Load(TimeSpan retention)
            => Load(retention, DateTime.UtcNow);

        // The clock used for the retention cutoff is an argument rather than DateTime.UtcNow read internally so a caller
        // can supply a fixed point in time instead of the wall clock.
        internal List<SegmentMetadata> Load(TimeSpan retention, DateTime nowUtc)
        {
            var all = new List<SegmentMetadata>();
            // For legacy journals (no WallClockUtc on disk), each file's own last-write time gives its newest entry's
            // real wall-clock time, against its media time - a lag estimate per file. These anchors form a
            // piecewise-linear lag curve, see EstimateLegacyWallClock.
            var fileAnchors = new List<LegacyLagAnchor>();
            lock (_lock)
            {
                if (!Directory.Exists(_dir)) return all;
                foreach (string file in Directory.GetFiles(_dir, GlobPattern))
                {
                    string[] lines;
                    try { lines = File.ReadAllLines(file); }
                    catch (Exception ex) { HLSPackager.Logger?.Error($"[SegmentJournal] - read failed {file}: {ex.Message}"); continue; }
                    SegmentMetadata lastInFile = null;
                    foreach (var line in lines)
                    {
                        if (string.IsNullOrWhiteSpace(line)) continue;
                        try
                        {
                            var m = JsonConvert.DeserializeObject<SegmentMetadata>(line);
                            if (m == null) continue;
                            // The entry with the highest SegmentIndex is taken as newest,
                            // regardless of its line position in the file.
                            if (lastInFile == null || m.SegmentIndex > lastInFile.SegmentIndex) lastInFile = m;
                            all.Add(m);
                        }
                        catch { /* skip corrupt line */ }
                    }
                    // Only a file whose newest entry lacks WallClockUtc gives an anchor; files
                    // already carrying wall-clock times add nothing.
                    if (lastInFile != null && lastInFile.WallClockUtc == default)
                    {
                        // Media time at the end of the newest segment, e.g. created 10:00:00 with
                        // length 6 s gives 10:00:06; a last write at 10:00:09 gives a 3 s lag.
                        var media = lastInFile.CreatedAtUtc.AddSeconds(lastInFile.SegmentLength);
                        double lag = (File.GetLastWriteTimeUtc(file) - media).TotalSeconds;
                        if (Math.Abs(lag) <= MaxLegacyLagSeconds) // an implausible estimate is never used as an anchor
                            fileAnchors.Add(new LegacyLagAnchor { MediaUtc = media, LagSeconds = lag });
                    }
                }
                // Must run before the cutoff filter below, since the filter reads LookupUtc, which
                // can depend on the WallClockUtc filled in here.
                EstimateLegacyWallClock(all, fileAnchors);
            }
            DateTime cutoff = nowUtc - retention;
            // Segments from several day files are merged and put in order by index; duplicates
            // across files are kept.
            return all.Where(m => m.LookupUtc >= cutoff).OrderBy(m => m.SegmentIndex).ToList();
        }

        private string AnchorFile => Path.Combine(_dir, "walloffset-" + _variantKey + ".json");

        /// <summary>
        /// Journals written before WallClockUtc was recorded carry media times only. Their wall-clock times are estimated
        /// from lag anchors: the walloffset-&lt;variant&gt;.json sidecar when it holds any, otherwise the per-file
        /// anchors gathered by Load (each journaled file's newest line against the file's last-write time), which are
        /// then saved as the sidecar. Between anchors the lag is interpolated linearly over media time (clamped past
        /// either end). When no entry lacks a wall-clock time, the sidecar is deleted.
        /// </summary>
        private void EstimateLegacyWallClock(List<SegmentMetadata> entries, List<LegacyLagAnchor> fileAnchors)
        {
            // Entries whose WallClockUtc was never set still hold default(DateTime) after
            // deserialization.
            var missing = entries.Where(m => m.WallClockUtc == default).ToList();
            if (missing.Count == 0)
            {
                try
                {
                    // The sidecar is dropped once every entry carries a real wall-clock time, so
                    // it cannot bias a later load.
                    if (File.Exists(AnchorFile)) File.Delete(AnchorFile);
                }
                catch { /* a leftover sidecar is harmless */ }
                return;
            }
            List<LegacyLagAnchor> stored = null;
            try
            {
                if (File.Exists(AnchorFile))
                    stored = JsonConvert.DeserializeObject<List<LegacyLagAnchor>>(File.ReadAllText(AnchorFile));
            }
            catch (Exception ex)
            {
                HLSPackager.Logger?.Error($"[SegmentJournal] - {_variantKey} - could not read {AnchorFile}: {ex.Message}");
            }
            // A stored sidecar takes precedence over fresh file anchors, because last-write times
            // change as files are appended to or copied.
            if (stored == null || stored.Count == 0)
            {
                stored = fileAnchors.OrderBy(a => a.MediaUtc).ToList();
                if (stored.Count == 0)
                {
                    HLSPackager.Logger?.Info($"[SegmentJournal] - {_variantKey} - " +
                        $"{missing.Count} entries have no server-clock time and no journal write time to estimate it from; they keep their media-clock time");
                    return;
                }
                // Anchors are saved on first use so later loads reuse the same estimate; a failed
                // save is only logged.
                try { File.WriteAllText(AnchorFile, JsonConvert.SerializeObject(stored)); }
                catch (Exception ex) { HLSPackager.Logger?.Error($"[SegmentJournal] - {_variantKey} - could not save {AnchorFile}: {ex.Message}"); }
            }
            // LagAt requires ascending MediaUtc; a sidecar read back from disk is not assumed to
            // be sorted.
            stored = stored.OrderBy(a => a.MediaUtc).ToList();
            foreach (var m in missing)
                m.WallClockUtc = m.CreatedAtUtc.AddSeconds(LagAt(stored, m.CreatedAtUtc));
            var minCreated = missing.Min(x => x.CreatedAtUtc);
            var maxCreated = missing.Max(x => x.CreatedAtUtc);
            HLSPackager.Logger?.Info($"[SegmentJournal] - {_variantKey} - estimated server-clock times for {missing.Count} entries written before it was recorded " +
                $"(lag {LagAt(stored, minCreated):F3}s to {LagAt(stored, maxCreated):F3}s, from {stored.Count} anchor(s))");
        }

        /// <summary>
        /// Piecewise-linear lag over media time between the given anchors, clamped to the first/last anchor's lag past
        /// either end. Anchors must be sorted ascending by MediaUtc.
        /// </summary>
        private static double LagAt(List<LegacyLagAnchor> anchors, DateTime mediaUtc)
        {
            // anchors must not be empty; the caller returns early when there are none.
            if (mediaUtc <= anchors[0].MediaUtc) return anchors[0].LagSeconds;
            for (int i = 1; i < anchors.Count; i++)
            {
                if (mediaUtc <= anchors[i].MediaUtc)
                {
                    var lo = anchors[i - 1]; var hi = anchors[i];
                    double span = (hi.MediaUtc - lo.MediaUtc).TotalSeconds;
                    // Two anchors sharing a media time would divide by zero; the later one's lag
                    // is used instead.
                    if (span <= 0) return hi.LagSeconds;
                    // Example: lag 2 s at 10:00 and 4 s at 10:10 gives 3 s at 10:05.
                    return lo.LagSeconds + (hi.LagSeconds - lo.LagSeconds) * (mediaUtc - lo.MediaUtc).TotalSeconds / span;
                }
            }
            return anchors[anchors.Count - 1].LagSeconds;
        }

        /// <summary>
        /// Deletes journal files for days older than (today - retention).
        /// </summary>
        public void Prune(TimeSpan retention)
        {
            // Whole days are compared, so a file is only deleted once its entire day is older than
            // the cutoff day; entries just past the retention may stay on disk until then.
            DateTime cutoffDay = (DateTime.UtcNow - retention).Date;
            lock (_lock)
            {
                if (!Directory.Exists(_dir)) return;
                foreach (string file in Directory.GetFiles(_dir, GlobPattern))
                {
                    // Files whose names do not end in a parseable yyyyMMdd are left alone.
                    if (!TryParseDay(file, out DateTime day)) continue;
                    if (day < cutoffDay)
                    {
                        try { File.Delete(file); }
                        catch (Exception ex) { HLSPackager.Logger?.Error($"[SegmentJournal] - prune failed {file}: {ex.Message}"); }
                    }
                }
            }
        }

        // File names are <prefix><variant>-<yyyyMMdd>.ndjson. Parse the part after the last '-' as the day.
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

        private static string Sanitize(string s)
        {
            if (string.IsNullOrEmpty(s)) return "default";
            foreach (char c in Path.GetInvalidFileNameChars()) s = s.Replace(c, '_');
            // Replaces invalid file-name characters and '-' with '_', so, for example, "a-b" and
            // "a_b" share the same files.
            return s.Replace('-', '_'); // '-' is our key/day separator; keep variant tokens distinct
        }
    }
}
