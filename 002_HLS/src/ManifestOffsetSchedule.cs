using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace HLS
{
    /// <summary>
    /// One "switch to offset X when this calendar occurrence arrives" rule for a time-shifted manifest.
    /// Recurs yearly:
    ///   Month 1-12,
    ///   Week 1-5 (4 = fourth, 5 = last occurrence of that weekday in that month),
    ///   DayOfWeek 0-6 (Sunday = 0),
    ///   Hour/Minute 24-hour clock, in the zone supplied to <see cref="ApplyMostRecent(TimeShiftedManifestConfig, DateTime, TimeZoneInfo, out string)"/>
    ///   (or server-local when the config declares none),
    ///   OffsetSeconds the manifest offset switched TO.
    /// The date math takes an explicit 'now' and zone; only <see cref="NowInZone"/> and the two-argument
    /// ApplyMostRecent overload read the clock.
    /// </summary>
    public class ManifestOffsetSchedule
    {
        /// <summary>1-12, January = 1 through December = 12, same ordinal basis as .NET DateTime.Month.</summary>
        public int Month { get; set; }

        /// <summary>1-5: 1st, 2nd, 3rd, 4th, 5th - where 5 means "the last (this weekday) of the month".</summary>
        public int Week { get; set; }

        /// <summary>0-6 (Sunday = 0), matching <c>(int)DateTime.DayOfWeek</c>.</summary>
        public int DayOfWeek { get; set; }

        /// <summary>0-23, 24-hour clock.</summary>
        public int Hour { get; set; }

        /// <summary>0-59.</summary>
        public int Minute { get; set; }

        /// <summary>The offset to switch TO at this occurrence, in whole seconds.</summary>
        public int OffsetSeconds { get; set; }

        public bool IsValid(out string error)
        {
            if (Month < 1 || Month > 12) { error = "month must be 1-12"; return false; }
            if (Week < 1 || Week > 5) { error = "week must be 1-5 (5 = last)"; return false; }
            if (DayOfWeek < 0 || DayOfWeek > 6) { error = "dayofweek must be 0 (Sunday) - 6 (Saturday)"; return false; }
            if (Hour < 0 || Hour > 23) { error = "hour must be 0-23"; return false; }
            if (Minute < 0 || Minute > 59) { error = "minute must be 0-59"; return false; }
            // Up to one full day of delay, both ends included.
            if (OffsetSeconds < 0 || OffsetSeconds > 86400) { error = "offsetseconds must be 0-86400"; return false; }
            error = null;
            return true;
        }

        /// <summary>
        /// The wall-clock moment this rule means within the given calendar year (DateTimeKind.Unspecified - compare only
        /// against a value of the SAME kind; the zone-aware path converts through <see cref="OccurrenceUtc"/> before comparing).
        /// Week=5 resolves to the last real occurrence of that weekday in that month, never a fixed day number -
        /// e.g. week=1, dayofweek=6 (Saturday), month=9, 14:30 in 2026 -> 2026-09-05 14:30; week=5, dayofweek=6,
        /// month=8, 02:00 in 2026 -> 2026-08-29 02:00.
        /// </summary>
        public DateTime OccurrenceInYear(int year)
        {
            int day;
            if (Week == 5)
            {
                int daysInMonth = DateTime.DaysInMonth(year, Month);
                int lastDow = (int)new DateTime(year, Month, daysInMonth).DayOfWeek;
                // Steps back from the month's last day to the requested weekday. Example: August
                // 2026 ends on Monday the 31st (1); for Saturday (6), (1-6+7)%7 = 2, giving the
                // 29th.
                day = daysInMonth - ((lastDow - DayOfWeek + 7) % 7);
            }
            else
            {
                int firstDow = (int)new DateTime(year, Month, 1).DayOfWeek;
                // Example: September 2026 starts on Tuesday (2); for Saturday (6), the offset is
                // 4, giving the 5th, plus 7 for each later week. Week 5 is handled above, since it
                // could pass the month's end.
                day = 1 + ((DayOfWeek - firstDow + 7) % 7) + (7 * (Week - 1));
            }
            return new DateTime(year, Month, day, Hour, Minute, 0, DateTimeKind.Unspecified);
        }

        /// <summary>
        /// The UTC instant <paramref name="occurrenceLocal"/> (a <see cref="DateTimeKind.Unspecified"/> wall-clock moment,
        /// in <paramref name="tz"/>'s local time) refers to. A wall-clock time inside a spring-forward gap (never occurs
        /// as stated) resolves FORWARD by minutes until it is valid again (02:30 -> 03:00 for a gap spanning
        /// 02:00-03:00) so the occurrence still fires once; a wall-clock time that occurs twice in a fall-back resolves
        /// with the smallest of its UTC offsets, i.e. the standard-time (later) reading. Never throws, unlike calling
        /// TimeZoneInfo.ConvertTimeToUtc directly on a wall-clock time that falls in a DST gap.
        /// </summary>
        public static DateTime OccurrenceUtc(DateTime occurrenceLocal, TimeZoneInfo tz)
        {
            var unspecified = DateTime.SpecifyKind(occurrenceLocal, DateTimeKind.Unspecified);
            if (tz.IsInvalidTime(unspecified))
            {
                // The cap only guards against an endless loop on pathological zone data.
                var resolved = unspecified;
                // Steps a minute at a time until a valid wall-clock time, e.g. 02:30 in a
                // 02:00-03:00 gap becomes 03:00.
                for (int i = 0; i < 24 * 60 && tz.IsInvalidTime(resolved); i++) resolved = resolved.AddMinutes(1);
                return TimeZoneInfo.ConvertTimeToUtc(resolved, tz);
            }
            if (tz.IsAmbiguousTime(unspecified))
            {
                TimeSpan currentOffset = tz.GetUtcOffset(unspecified);
                TimeSpan earliest = currentOffset;
                foreach (var candidate in tz.GetAmbiguousTimeOffsets(unspecified))
                    if (candidate < earliest) earliest = candidate;
                // Subtracting the smallest offset gives the later UTC instant, e.g. 01:30 with
                // offsets -4 h and -5 h gives 06:30 UTC.
                return DateTime.SpecifyKind(unspecified - earliest, DateTimeKind.Utc);
            }
            return TimeZoneInfo.ConvertTimeToUtc(unspecified, tz);
        }

        /// <summary>
        /// Checks both the current and previous local-year occurrence of every rule and returns whichever OCCURRENCE (not
        /// rule) has fired most recently at or before <paramref name="nowLocal"/> - occurrences are compared by
        /// their own wall-clock date, never by calendar position in the year.
        /// </summary>
        public static bool TryGetMostRecent(IList<ManifestOffsetSchedule> rules, DateTime nowLocal, out ManifestOffsetSchedule rule, out DateTime occurrence)
        {
            rule = null;
            occurrence = DateTime.MinValue;
            if (rules == null) return false;
            foreach (var candidate in rules)
            {
                for (int y = nowLocal.Year - 1; y <= nowLocal.Year; y++)
                {
                    // Last year too: a rule whose occurrence this year is still ahead last fired in the previous year.
                    var occ = candidate.OccurrenceInYear(y);
                    // Using >= means that for equal occurrences the rule listed later wins.
                    if (occ <= nowLocal && occ >= occurrence) { rule = candidate; occurrence = occ; }
                }
            }
            return rule != null;
        }

        /// <summary>
        /// Zone-aware form: each rule's local wall-clock occurrence in <paramref name="tz"/> is resolved to UTC via
        /// <see cref="OccurrenceUtc"/>, and the occurrence with the latest UTC instant at or before
        /// <paramref name="nowUtc"/> wins. <paramref name="occurrence"/> is returned as its local wall-clock value.
        /// </summary>
        public static bool TryGetMostRecent(IList<ManifestOffsetSchedule> rules, DateTime nowUtc, TimeZoneInfo tz,
            out ManifestOffsetSchedule rule, out DateTime occurrence)
        {
            rule = null;
            occurrence = DateTime.MinValue;
            DateTime mostRecentUtc = DateTime.MinValue;
            if (rules == null) return false;
            // Years are taken in the zone's local time, since near New Year the UTC year can
            // differ from the local one.
            int nowLocalYear = TimeZoneInfo.ConvertTimeFromUtc(nowUtc, tz).Year;
            foreach (var candidate in rules)
            {
                for (int y = nowLocalYear - 1; y <= nowLocalYear; y++)
                {
                    var occ = candidate.OccurrenceInYear(y);
                    var occUtc = OccurrenceUtc(occ, tz);
                    // Compared in UTC, so two occurrences on either side of a DST change are
                    // ordered correctly.
                    if (occUtc <= nowUtc && occUtc >= mostRecentUtc)
                    {
                        rule = candidate; occurrence = occ; mostRecentUtc = occUtc;
                    }
                }
            }
            return rule != null;
        }

        /// <summary>Which occurrence is coming up next after <paramref name="nowLocal"/>.</summary>
        public static bool TryGetNext(IList<ManifestOffsetSchedule> rules, DateTime nowLocal, out ManifestOffsetSchedule rule, out DateTime occurrence)
        {
            rule = null;
            occurrence = DateTime.MaxValue;
            if (rules == null) return false;
            foreach (var candidate in rules)
            {
                // This year and next, so a rule already past this year still gives its next-year
                // occurrence.
                for (int y = nowLocal.Year; y <= nowLocal.Year + 1; y++)
                {
                    var occ = candidate.OccurrenceInYear(y);
                    if (occ > nowLocal && occ < occurrence) { rule = candidate; occurrence = occ; }
                }
            }
            return rule != null;
        }

        /// <summary>
        /// The representation of "which occurrence" LastAppliedSchedule remembers after firing - occurrence
        /// wall-clock time + offset - so a later tick with the same most-recent occurrence is a no-op.
        /// Kept human-readable.
        /// </summary>
        public static string MakeKey(DateTime occurrence, int offsetSeconds)
            => occurrence.ToString("yyyyMMdd'T'HHmm", CultureInfo.InvariantCulture) + "|" + offsetSeconds.ToString();

        /// <summary>
        /// A deterministic rendering of a rule set's content, for comparing two snapshots of the same rule set.
        /// Rules are order-independent (TryGetMostRecent/TryGetNext pick purely by date), so each rule's fields are
        /// joined, the rules sorted ordinally and joined with ';'.
        /// </summary>
        public static string CanonicalString(IEnumerable<ManifestOffsetSchedule> rules)
        {
            if (rules == null) return "";
            return string.Join(";", rules
                .Select(r => $"{r.Month}|{r.Week}|{r.DayOfWeek}|{r.Hour:D2}:{r.Minute:D2}|{r.OffsetSeconds}")
                .OrderBy(s => s, StringComparer.Ordinal));
        }

        // Week names for Describe()'s human-readable rendering.
        private static readonly string[] WeekNames = { "", "First", "Second", "Third", "Fourth", "Last" };

        /// <summary>
        /// Resolves a timezone id, never throwing: null/empty uses <see cref="TimeZoneInfo.Local"/> (server-local); a
        /// nonempty id that isn't installed on this machine also falls back to server-local rather than crashing,
        /// returning a warning string the caller can log.
        /// </summary>
        public static TimeZoneInfo ResolveZone(string timeZoneId, out string warning)
        {
            warning = null;
            if (string.IsNullOrEmpty(timeZoneId)) return TimeZoneInfo.Local;
            try { return TimeZoneInfo.FindSystemTimeZoneById(timeZoneId); }
            catch (Exception)
            {
                warning = $"Unknown timezone id '{timeZoneId}' - falling back to server local ({TimeZoneInfo.Local.Id})";
                return TimeZoneInfo.Local;
            }
        }

        /// <summary>
        /// The configured zone's own local wall-clock "now".
        /// </summary>
        public static DateTime NowInZone(string timeZoneId)
        {
            var tz = ResolveZone(timeZoneId, out _);
            return TimeZoneInfo.ConvertTimeFromUtc(DateTime.UtcNow, tz);
        }

        /// <summary>
        /// Reads DateTime.UtcNow once and applies the most recent occurrence in the zone configured in
        /// <paramref name="config"/>. Returns false without touching anything when the config has no schedule or no
        /// occurrence has fired yet this/last year. <paramref name="detail"/> carries a human-readable description of
        /// what changed.
        /// </summary>
        public static bool ApplyMostRecent(TimeShiftedManifestConfig config, out string detail)
        {
            var tz = ResolveZone(config?.ScheduleTimeZoneId, out string zoneProblem);
            bool applied = ApplyMostRecent(config, DateTime.UtcNow, tz, out detail);
            // The rules fired in the fallback zone, not the configured one named in the detail.
            if (applied && zoneProblem != null)
                detail += " - " + zoneProblem;
            return applied;
        }

        /// <summary>
        /// Server-local convention: compares occurrences by the given local wall-clock time
        /// <paramref name="nowLocal"/>, without any zone conversion.
        /// </summary>
        public static bool ApplyMostRecent(TimeShiftedManifestConfig config, DateTime nowLocal, out string detail)
        {
            detail = null;
            if (config == null || config.Schedules == null || config.Schedules.Count == 0) return false;
            if (!TryGetMostRecent(config.Schedules, nowLocal, out var rule, out var occurrence)) return false;
            return Apply(config, rule, occurrence, out detail);
        }

        /// <summary>
        /// Zone-aware ApplyMostRecent: evaluates each occurrence's own wall-clock date with <paramref name="tz"/> as the
        /// local zone and compares firings by the UTC instant each one resolves to, so the decision never reads the
        /// clock or the server's zone (<paramref name="nowUtc"/> and <paramref name="tz"/> are inputs). The same
        /// occurrence never fires twice, since LastAppliedSchedule remembers it.
        /// </summary>
        public static bool ApplyMostRecent(TimeShiftedManifestConfig config, DateTime nowUtc, TimeZoneInfo tz, out string detail)
        {
            detail = null;
            if (config == null || config.Schedules == null || config.Schedules.Count == 0) return false;
            if (!TryGetMostRecent(config.Schedules, nowUtc, tz, out var rule, out var occurrence)) return false;
            return Apply(config, rule, occurrence, out detail);
        }

        private static bool Apply(TimeShiftedManifestConfig config, ManifestOffsetSchedule rule, DateTime occurrence, out string detail)
        {
            detail = null;
            var key = MakeKey(occurrence, rule.OffsetSeconds);
            // The key includes the offset, so editing a rule's offset re-fires the same occurrence
            // with the new value.
            if (key == config.LastAppliedSchedule) return false; // already fired this exact occurrence

            var previous = config.Offset;
            // Only Offset changes; OffsetCorrection and per-encoder corrections are left as they
            // are.
            config.Offset = TimeSpan.FromSeconds(rule.OffsetSeconds);
            config.LastAppliedSchedule = key;
            var zoneLabel = string.IsNullOrEmpty(config.ScheduleTimeZoneId) ? "server-local" : config.ScheduleTimeZoneId;
            detail = $"'{config.Name}' offset {previous.TotalSeconds}s -> {rule.OffsetSeconds}s "
                     + $"(rule {rule.Describe()}, occurrence {occurrence:yyyy-MM-dd HH:mm} {zoneLabel})";
            return true;
        }

        /// <summary>Human-readable form of this one rule.</summary>
        public string Describe()
        {
            string weekName = Week >= 1 && Week <= 5 ? WeekNames[Week] : Week.ToString();
            string dowName = DayOfWeek >= 0 && DayOfWeek <= 6 ? ((System.DayOfWeek)DayOfWeek).ToString() : DayOfWeek.ToString();
            string monthName = Month >= 1 && Month <= 12 ? CultureInfo.InvariantCulture.DateTimeFormat.GetMonthName(Month) : Month.ToString();
            return $"{weekName} {dowName} of {monthName} {Hour:D2}:{Minute:D2} -> {OffsetSeconds}s";
        }
    }

    /// <summary>View of a rule set's next scheduled change.</summary>
    public class NextScheduleInfo
    {
        /// <summary>Local wall-clock moment the next rule's occurrence arrives, formatted yyyy-MM-ddTHH:mm:ss.</summary>
        public string NextLocal { get; set; }

        /// <summary>The offset (seconds) that rule switches the manifest TO.</summary>
        public int OffsetSeconds { get; set; }

        /// <summary>
        /// The timezone id the schedule's wall-clock moments are evaluated in, or "server local" when
        /// ScheduleTimeZoneId is empty.
        /// </summary>
        public string TimeZone { get; set; }
    }
}
