using System.Text;
using System.Collections.Generic;
using System.Collections.Concurrent;
using System.Globalization;
using System.IO;
using NAudio.Wave;
using CleanStreamPrototypes;
using Newtonsoft.Json;
using System.Linq;
using HLS.SCTE35;



using System;
using CCSTimer;

namespace HLS
{
    public class HLSPackager : IPackager
    {       
        private IWaveProvider sourceStream;
        private QueueTimer encodeTimer;
        private byte[] readBuffer;
        private int markingBytes;
        private int markingBytesRemaining;
        private int segmentByteCount;
        private int inputBytesPerSegment;
        private uint spliceEventID;
        private SpliceRequest currentCue;
        private MarkerJournal _markerJournal;
        private bool _archiveRestored;

        // A break whose last piece would be shorter than this fraction of a
        // segment is finished inside the segment before it.
        private const double MaxBreakTailFraction = 0.18;

        public static readonly int MSPerEncode = 100;

        public static log4net.ILog Logger { get; set; }
        
        public bool Enabled { get; set; }

        public string Name { get; private set;  }

        [JsonIgnore]
        public bool InternallyTriggered { get; set; }

        public string Title {
            get {
                return title;
            }
            set {
                // The current segment is closed under the old title before the new one applies, so
                // a segment never carries two titles.
                if (Enabled) {
                    Package ();
                }
                title = value;
            }
        }

        public int Id { get; set; } = -1;

        private Dictionary<int, HLSEncoder> encoders = new Dictionary<int, HLSEncoder>();

        private Dictionary<int, IHLSOutput> outputs = new Dictionary<int, IHLSOutput>();

        
        private TimeSpan mediaSegmentDuration = TimeSpan.FromSeconds(5);
        
        
        private string title;

        private bool markSegments;

        // --- Scheduled SCTE-35 splices -------------------
        //
        // ScheduleSplice books a break ahead of time: an announcement goes
        // out before the booked time, then a CUE-OUT/CUE-IN pair is marked
        // on the segment boundaries when the booked time comes.
        private uint nextAutoSpliceEventId = 1;
        private readonly ConcurrentDictionary<uint, ScheduledSplice> scheduledSplices =
            new ConcurrentDictionary<uint, ScheduledSplice>();

        private readonly List<SpliceRequest> pendingSignals = new List<SpliceRequest>();

        private readonly ConcurrentDictionary<uint, DateTime> firedSplices =
            new ConcurrentDictionary<uint, DateTime>();

        public bool ArchivePersistenceEnabled { get; set; } = true;

        /// <summary>
        /// Markers recorded for this packager, restored from the marker
        /// journal at startup. Bookings are persisted as SPLICE- events (one
        /// record per revision); at startup the bookings still in the future
        /// are re-armed, while those whose cue time has gone by are not.
        /// </summary>
        [JsonIgnore]
        public List<MarkerEvent> MarkerHistory { get; private set; } = new List<MarkerEvent>();

        /// <summary>
        /// Changes to a booking already at least this small leave the booking,
        /// and any announce-cancel already sent, untouched. A cue builder that
        /// repeats itself every few seconds to keep its downstream alive would
        /// otherwise churn revisions (announce, cancel, re-announce) on every
        /// pass.
        /// </summary>
        public double SpliceUpdateToleranceSec { get; set; } = 1.0;

        /// <summary>
        /// How long a booking's event id stays remembered after the break has
        /// gone to air. A late duplicate of an already-fired booking — a cue
        /// builder repeating itself for a few seconds — is then
        /// ignored instead of arming a second, unplanned break. Zero
        /// disables the memory and such a duplicate starts a fresh booking.
        /// </summary>
        public double SpliceFiredMemorySec { get; set; } = 3600.0;

        public bool MarkSegments {
            get {
                return markSegments;
            }
            set {
                if (value == markSegments)
                    return;
                // Flipping the mark state mid-segment closes that segment first, so the mark
                // applies from a segment boundary. While disabled, turning it off also clears any
                // pending cue.
                if (Enabled) {
                    Package ();
                } else {
                    currentCue = null;
                }
                // Turning it off ends a break at once: its cue window closes here, as Package
                // closes one that runs out.
                if (!value) {
                    if (currentCue != null)
                        RecordMarker("CUE-IN", 0, null, spliceEventID);
                    markingBytes = 0;
                    markingBytesRemaining = 0;
                    currentCue = null;
                }
                markSegments = value;
            }
        }

        public TimeSpan ArchiveRetention {
            get {
                return archiveRetention;
            }
            set {
                TimeSpan previousRetention = archiveRetention;
                archiveRetention = value;
                Logger?.Info ($"[HLSPackager] -[{Name}] - set archive retention to {value.TotalHours}h");
                foreach (HLSEncoder encoder in encoders.Values) {
                    // Only encoders still on the packager-wide retention follow it. An encoder
                    // given its own value through SetEncoderArchiveRetention keeps that value.
                    if (encoder.ArchiveRetention == previousRetention) {
                        encoder.ArchiveRetention = value;
                    }
                }
                archiveRetention = value;
            }
        }

        [JsonIgnore]
        public byte[] SilenceAssetData { get; private set; }

        [JsonIgnore]
        public string SilenceAssetName { get; private set; }

        public string SilenceAssetFilePath { get; set; }

        public void SetSilenceAsset(byte[] data, string filename) {
            SilenceAssetData = data;
            SilenceAssetName = filename;
            Logger?.Info($"[HLSPackager] -[{Name}] - Silence asset set: {filename} ({data.Length} bytes)");
        }

        public void LoadSilenceAssetFromFile(string filePath) {
            if (!string.IsNullOrEmpty(filePath) && System.IO.File.Exists(filePath)) {
                SilenceAssetData = System.IO.File.ReadAllBytes(filePath);
                SilenceAssetName = System.IO.Path.GetFileName(filePath);
                SilenceAssetFilePath = filePath;
                Logger?.Info($"[HLSPackager] -[{Name}] - Silence asset loaded from: {filePath} ({SilenceAssetData.Length} bytes)");
            }
        }

        private TimeSpan archiveRetention = TimeSpan.FromHours(24);

        public List<TimeShiftedManifestConfig> TimeShiftedManifests { get; set; } = new List<TimeShiftedManifestConfig>();



        public HLSEncoder[] Encoders { get { return encoders.Values.ToArray (); } }

        public IHLSOutput[] Outputs { get { return outputs.Values.ToArray (); } }
        
        public TimeLimitedQueue<Tuple<DateTime, string, string>> MetadataHistory { get; set; } = 
            new TimeLimitedQueue<Tuple<DateTime, string, string>>(7, (tuple) => tuple.Item1);

        private object _encodeMutex = new object ();

        public event EventHandler<StoppedEventArgs> PlaybackStopped;

        [JsonIgnore]
        public TimeSpan MediaSegmentDuration { 
            get {
                return mediaSegmentDuration;
            }
            set {
                mediaSegmentDuration = value;
                Logger?.Info ($"[HLSPackager] -[{Name}] - set media segment duration {mediaSegmentDuration.ToString ()}");

                if(sourceStream != null) {
                    // Changing the duration resizes readBuffer without taking _encodeMutex, so it
                    // can race with EncodeBytes. SetMediaSegmentDuration does the same work under
                    // the lock.
                    inputBytesPerSegment = (int)(sourceStream.WaveFormat.AverageBytesPerSecond * mediaSegmentDuration.TotalSeconds);
                    readBuffer = new byte[inputBytesPerSegment];
                }

                foreach (HLSEncoder encoder in encoders.Values) {
                    encoder.MediaSegmentDuration = mediaSegmentDuration;
                }
            }
        }

        /// <summary>
        /// Sets the media segment duration with thread-safe throttling.
        /// This method acquires the encode mutex before updating segment timing.
        /// </summary>
        /// <param name="duration">The new segment duration.</param>
        public void SetMediaSegmentDuration(TimeSpan duration) {
            lock (_encodeMutex) {
                mediaSegmentDuration = duration;
                Logger?.Info ($"[HLSPackager] -[{Name}] - set media segment duration (thread-safe) {mediaSegmentDuration.ToString ()}");

                if(sourceStream != null) {
                    inputBytesPerSegment = (int)(sourceStream.WaveFormat.AverageBytesPerSecond * mediaSegmentDuration.TotalSeconds);
                    readBuffer = new byte[inputBytesPerSegment];
                }

                foreach (HLSEncoder encoder in encoders.Values) {
                    encoder.MediaSegmentDuration = mediaSegmentDuration;
                }
            }
        }
        
        private int mediaSegmentCount = 10;

        public int MediaSegmentCount { 
            get {
                return mediaSegmentCount;
            }
            set {
                mediaSegmentCount = value;
                Logger?.Info ("[HLSPackager] -[" + Name + "] - set media segment count " + mediaSegmentCount.ToString ());

                foreach (HLSEncoder encoder in encoders.Values) {
                    encoder.SegmentCount = mediaSegmentCount;
                }
            }
        }


        public HLSPackager(string Name)
        {
            this.Name = Name;
            Logger?.Info ($"[HLSPackager] -[{Name}] - created {mediaSegmentDuration.ToString()}");
        }

        #region Scheduled splices

        /// <summary>
        /// Next free splice_event_id, used when a break is marked without
        /// one. Zero is reserved as "unallocated" throughout the packager.
        /// </summary>
        public uint AllocateSpliceEventId()
        {
            return nextAutoSpliceEventId++;
        }

        /// <summary>
        /// Books a splice for the given event id at startUtc lasting
        /// durationSec, and returns the booking (null if it is refused).
        ///
        /// With announceLeadSec above zero the out-of-network announcement
        /// goes out that long before the booked time, otherwise on the next
        /// pass. Booking an event id again replaces the booking; a repeat
        /// within SpliceUpdateToleranceSec only refreshes it. If the old
        /// booking has already announced, a cancel is signalled first. An
        /// event id that went to air within SpliceFiredMemorySec is refused.
        /// If the booked time has already passed the break fires on the
        /// next segment boundary.
        /// </summary>
        public ScheduledSplice ScheduleSplice(uint eventId, DateTime startUtc, double durationSec, double announceLeadSec = 0)
        {
            // 0 means "no id" throughout: a failed ID parse leaves 0, and the fired memory and
            // restore both skip it.
            if (eventId == 0)
            {
                Logger?.Warn($"[HLSPackager] -[{Name}] - ScheduleSplice rejected: event id 0 is reserved");
                return null;
            }

            // Booked times are kept as UTC so they compare directly with DateTime.UtcNow. An
            // Unspecified time is taken to be UTC already, not converted.
            if (startUtc.Kind == DateTimeKind.Local)
                startUtc = startUtc.ToUniversalTime();
            else if (startUtc.Kind == DateTimeKind.Unspecified)
                startUtc = DateTime.SpecifyKind(startUtc, DateTimeKind.Utc);

            DateTime now = DateTime.UtcNow;
            // Without a lead there is no announce time. AnnouncementDue then decides whether to
            // announce on the next pass.
            DateTime? announceUtc = announceLeadSec > 0 ? startUtc.AddSeconds(-announceLeadSec) : (DateTime?)null;

            // Remembrance first: an event id that has already gone to air is
            // a late duplicate of a finished break and must not arm another
            // one — even a repeat of the booking that fired. This also covers
            // an immediate booking (startUtc at or before now), which fires
            // on the very first pass and would otherwise be gone before a
            // fired-flag check could see it. Stale memory is discarded.
            if (SpliceFiredMemorySec > 0
                && firedSplices.TryGetValue(eventId, out DateTime firedUtc))
            {
                TimeSpan since = now - firedUtc;
                if (since.TotalSeconds < SpliceFiredMemorySec)
                {
                    Logger?.Warn($"[HLSPackager] -[{Name}] - ScheduleSplice rejected: splice {eventId} already "
                        + $"went to air at {firedUtc:o}; ignoring a re-book for {startUtc:o}");
                    return null;
                }
                // An entry at least SpliceFiredMemorySec old no longer blocks the id, and is
                // removed so a fresh booking can be made.
                firedSplices.TryRemove(eventId, out _);
            }

            // A Fired booking is removed right away by ProcessScheduledSplices, so in practice
            // every booking found here is still pending.
            if (scheduledSplices.TryGetValue(eventId, out ScheduledSplice existing) && !existing.Fired)
            {
                double startShift = (existing.StartUtc - startUtc).TotalSeconds;
                // Both checks are inclusive. With the default tolerance of 1.0, a start moved by
                // exactly 1s still counts as the same booking.
                bool startUnchanged = Math.Abs(startShift) <= SpliceUpdateToleranceSec;
                bool durationUnchanged = Math.Abs(existing.DurationSec - durationSec) <= SpliceUpdateToleranceSec;

                if (startUnchanged && durationUnchanged)
                {
                    // The same booking again. Refresh it and stop there: no
                    // announce-cancel, no new revision.
                    existing.UpdatedUtc = now;
                    return existing;
                }

                // Downstream already heard the old announcement, so it is withdrawn under the old
                // revision before the new one is announced.
                if (existing.Announced)
                {
                    QueueSignal(new SpliceRequest
                    {
                        EventId = eventId,
                        Cancel = true,
                        SpliceUtc = now,
                        Revision = existing.Revision,
                        IsAnnouncement = true,
                    });
                    // The cancel is journalled under the old revision, and SPLICE-UPDATED follows.
                    // Restore keeps only the last record per id, so the update wins.
                    RecordMarker("SPLICE-CANCELLED", existing.DurationSec, null, eventId, existing.StartUtc, existing.Revision);
                }

                existing.StartUtc = startUtc;
                existing.DurationSec = durationSec;
                existing.AnnounceUtc = announceUtc;
                // Clearing Announced makes the next pass announce the new revision again, if there
                // is still time before the start.
                existing.Announced = false;
                existing.AnnouncedUtc = null;
                existing.Revision++;
                existing.UpdatedUtc = now;

                Logger?.Info($"[HLSPackager] -[{Name}] - splice {eventId} rescheduled to {startUtc:o} "
                    + $"({durationSec:F2}s, revision {existing.Revision})");
                RecordMarker("SPLICE-UPDATED", durationSec, null, eventId, startUtc, existing.Revision);
                return existing;
            }

            ScheduledSplice booking = new ScheduledSplice
            {
                EventId = eventId,
                StartUtc = startUtc,
                DurationSec = durationSec,
                AnnounceUtc = announceUtc,
                CreatedUtc = now,
                UpdatedUtc = now,
            };
            // A fired booking that outlived the fired memory is replaced here. A new one starts at
            // revision 0 with no AvailNum or program id, which the caller sets afterwards.
            scheduledSplices[eventId] = booking;

            Logger?.Info($"[HLSPackager] -[{Name}] - splice {eventId} scheduled for {startUtc:o} ({durationSec:F2}s)"
                + (announceUtc.HasValue ? $", announcing at {announceUtc.Value:o}" : ", announcing now"));
            RecordMarker("SPLICE-SCHEDULED", durationSec, null, eventId, startUtc);
            return booking;
        }

        /// <summary>
        /// Drops a booking before it fires. If it has already announced, the
        /// cancel flag goes downstream so ad servers stop waiting for a break
        /// that isn't coming. Returns false if there was no booking to cancel
        /// (including one that has already gone to air).
        /// </summary>
        public bool CancelSplice(uint eventId)
        {
            // Removal comes first, so a concurrent pass cannot fire a booking that is being
            // cancelled.
            if (!scheduledSplices.TryRemove(eventId, out ScheduledSplice booking))
            {
                Logger?.Warn($"[HLSPackager] -[{Name}] - CancelSplice: no booking for event id {eventId}");
                return false;
            }

            // Fired bookings are removed as they fire, so this branch only catches a booking
            // caught between being flagged and being removed.
            if (booking.Fired)
            {
                Logger?.Warn($"[HLSPackager] -[{Name}] - CancelSplice: splice {eventId} has already fired");
                return false;
            }

            // A booking never announced leaves nothing to retract downstream. Only the journal
            // records the cancel.
            if (booking.Announced)
            {
                QueueSignal(new SpliceRequest
                {
                    EventId = eventId,
                    Cancel = true,
                    SpliceUtc = DateTime.UtcNow,
                    Revision = booking.Revision,
                    IsAnnouncement = true,
                });
            }

            Logger?.Info($"[HLSPackager] -[{Name}] - splice {eventId} cancelled (was due {booking.StartUtc:o}, "
                + (booking.Announced ? "cancel signalled downstream)" : "never announced)"));
            RecordMarker("SPLICE-CANCELLED", booking.DurationSec, null, eventId, booking.StartUtc, booking.Revision);
            return true;
        }

        /// <summary>
        /// Bookings still waiting, soonest first.
        /// </summary>
        public List<ScheduledSplice> GetScheduledSplices()
        {
            // The list is a snapshot. Changing an item changes the live booking, but adding or
            // removing items does not touch the schedule.
            return scheduledSplices.Values.Where(s => !s.Fired).OrderBy(s => s.StartUtc).ToList();
        }

        private void QueueSignal(SpliceRequest request)
        {
            lock (pendingSignals)
            {
                pendingSignals.Add(request);
            }
        }

        private SpliceRequest[] DrainSignals()
        {
            lock (pendingSignals)
            {
                if (pendingSignals.Count == 0)
                    return null;
                SpliceRequest[] signals = pendingSignals.ToArray();
                pendingSignals.Clear();
                return signals;
            }
        }

        /// <summary>
        /// Remembers that a booking went to air and drops fired-memory
        /// entries older than SpliceFiredMemorySec.
        /// </summary>
        private void RememberFired(uint eventId, DateTime nowUtc)
        {
            if (SpliceFiredMemorySec <= 0)
                return;
            firedSplices[eventId] = nowUtc;
            // Old entries are pruned only when a new fire is recorded, so the memory stays bounded
            // with no timer of its own.
            if (firedSplices.Count > 1)
            {
                foreach (KeyValuePair<uint, DateTime> entry in firedSplices.ToList())
                {
                    if ((nowUtc - entry.Value).TotalSeconds >= SpliceFiredMemorySec)
                        firedSplices.TryRemove(entry.Key, out _);
                }
            }
        }

        /// <summary>
        /// Announces due bookings out-of-network and fires bookings whose time
        /// has come. Runs once per segment boundary.
        /// 
        /// An announcement only goes out while the booked start is more than
        /// half a segment away. A booking fires once the booked start is
        /// less than half a segment away. A booking that falls due while a
        /// break is already being marked is dropped.
        /// </summary>
        private void ProcessScheduledSplices(DateTime nowUtc)
        {
            if (scheduledSplices.IsEmpty)
                return;

            // Half a segment is the snap window. Example: with 5s segments, a booking fires on the
            // first boundary less than 2.5s before its start, or any boundary after it.
            double leadSec = mediaSegmentDuration.TotalSeconds / 2;

            // Bookings are handled soonest first, so when two fall due on one boundary the earlier
            // one wins and the later one meets markSegments already set.
            foreach (ScheduledSplice booking in scheduledSplices.Values.OrderBy(s => s.StartUtc).ToList())
            {
                if (booking.Fired)
                    continue;

                if (booking.AnnouncementDue(nowUtc))
                {
                    double secondsUntil = (booking.StartUtc - nowUtc).TotalSeconds;
                    // Too close to the booked time to announce; the break
                    // fires without an announcement.
                    if (secondsUntil > leadSec)
                    {
                        QueueSignal(new SpliceRequest
                        {
                            EventId = booking.EventId,
                            OutOfNetwork = true,
                            DurationSec = booking.DurationSec,
                            OffsetSec = secondsUntil,
                            SpliceUtc = booking.StartUtc,
                            AvailNum = booking.AvailNum,
                            UniqueProgramId = booking.UniqueProgramId,
                            IsAnnouncement = true,
                            Revision = booking.Revision,
                        });
                        booking.Announced = true;
                        booking.AnnouncedUtc = nowUtc;
                        Logger?.Info($"[HLSPackager] -[{Name}] - splice {booking.EventId} announced "
                            + $"{secondsUntil:F2}s ahead of {booking.StartUtc:o}");
                    }
                }

                // Fire on the segment boundary nearest the booking's start time.
                if (nowUtc >= booking.StartUtc.AddSeconds(-leadSec))
                {
                    // A break shorter than a segment cannot be placed
                    // (see BreakIsRepresentable); the booking is dropped.
                    if (booking.DurationSec > 0
                        && !BreakIsRepresentable(
                            TimeSpan.FromSeconds(booking.DurationSec),
                            $"splice {booking.EventId}"))
                    {
                        scheduledSplices.TryRemove(booking.EventId, out _);
                        continue;
                    }

                    // The booking is marked fired and remembered before the on-air check, so a
                    // booking dropped because another break is on air still blocks re-books of its
                    // id.
                    booking.Fired = true;

                    RememberFired(booking.EventId, nowUtc);

                    // Only one break is marked at a time. A booking that clashes is dropped, not
                    // deferred.
                    if (markSegments)
                    {
                        Logger?.Warn($"[HLSPackager] -[{Name}] - splice {booking.EventId} due but a break is "
                            + "already on air; booking dropped");
                        scheduledSplices.TryRemove(booking.EventId, out _);
                        continue;
                    }

                    scheduledSplices.TryRemove(booking.EventId, out _);

                    // The field is set directly rather than through MarkSegments, because that
                    // setter would call Package again while the mutex is already held.
                    markSegments = true;

                    // A booking with a duration runs for that long; one
                    // without stays open until it is ended.
                    if (booking.DurationSec > 0)
                        ArmBreak(TimeSpan.FromSeconds(booking.DurationSec), booking.EventId);
                    else
                    {
                        spliceEventID = booking.EventId;
                        // An open-ended cue has no byte count, so it stays on until CUE=FALSE or
                        // SPLICE ACTION=IN clears MarkSegments.
                        currentCue = new SpliceRequest
                        {
                            EventId = spliceEventID,
                            OutOfNetwork = true,
                            DurationSec = 0,
                            SpliceUtc = DateTime.UtcNow,
                            AvailNum = (byte)(spliceEventID & 0xFF),
                        };
                        RecordMarker("CUE-OUT", 0, currentCue.BuildTimeless().EncodeToBase64(), spliceEventID);
                    }

                    Logger?.Info($"[HLSPackager] -[{Name}] - splice {booking.EventId} fired (booked {booking.StartUtc:o})");
                }
            }
        }

        /// <summary>
        /// Re-arms scheduled splices persisted as SPLICE- records when the
        /// journal is loaded at startup. Only the latest record of each event
        /// id counts; cancelled bookings and those whose time has passed are
        /// skipped.
        /// </summary>
        private void RestoreScheduledSplices()
        {
            try
            {
                DateTime nowUtc = DateTime.UtcNow;
                // Records are read in journal order, so the last SPLICE- record for each event id
                // is its latest state.
                Dictionary<long, MarkerEvent> last = new Dictionary<long, MarkerEvent>();
                foreach (MarkerEvent ev in MarkerHistory)
                {
                    if (ev?.Type != null && ev.Type.StartsWith("SPLICE-"))
                        last[ev.EventId] = ev;
                }
                int restored = 0;
                foreach (KeyValuePair<long, MarkerEvent> kv in last)
                {
                    MarkerEvent ev = kv.Value;
                    if (ev.Type == "SPLICE-CANCELLED")
                        continue;

                    if (!ev.SpliceUtc.HasValue)
                        continue;

                    DateTime spliceUtc = ev.SpliceUtc.Value;
                    // A booking whose time has passed is not fired late on startup. The id range
                    // check guards the cast from long to uint just below.
                    if (spliceUtc <= nowUtc || ev.EventId < 1 || ev.EventId > uint.MaxValue)
                        continue;

                    uint eventId = (uint)ev.EventId;
                    scheduledSplices[eventId] = new ScheduledSplice
                    {
                        EventId = eventId,
                        StartUtc = spliceUtc,
                        DurationSec = ev.DurationSec,
                        Revision = ev.Revision,
                        CreatedUtc = ev.Utc,
                        UpdatedUtc = nowUtc,
                    };
                    // The id allocator is moved past every restored id, so new auto ids do not
                    // clash with them.
                    if (eventId >= nextAutoSpliceEventId)
                        nextAutoSpliceEventId = eventId + 1;
                    restored++;
                }
                if (restored > 0)
                    Logger?.Info($"[HLSPackager] -[{Name}] - re-armed {restored} scheduled splice(s) from the marker journal");
            }
            catch (Exception ex)
            {
                Logger?.Error($"[HLSPackager] -[{Name}] - scheduled splice restore failed: {ex.Message}");
            }
        }

        #endregion

        public void Rename(string Name)
        {
            // At this point Name is the parameter, so the log shows only the new name.
            Logger?.Info ($"[HLSPackager] -[{Name}] - renaming packager to {Name} child encoders will also be renamed");
            // Stop clears Enabled, so whether to play again is read before it.
            bool wasEnabled = Enabled;
            if (wasEnabled)
                Stop ();
            
            foreach (HLSEncoder encoder in encoders.Values) {
                // Encoder names are rewritten by plain substring replace. Any other occurrence of
                // the old packager name in an encoder name changes too.
                encoder.Name = encoder.Name.Replace (this.Name, Name);
            }
            
            this.Name = Name;
            
            if (wasEnabled)
                Play ();

            RefreshMasterPlaylist ();
        }

        private void Package()
        {
            lock (_encodeMutex) {

                // Signals queued by bookings, cancels and announcements go out on this segment
                // boundary only. They are drained once and shared by every encoder, so none is
                // sent twice.
                SpliceRequest[] signals = DrainSignals();
                // An announcement's offset was measured when it was queued, a segment ago. The
                // encoders build it against the end of this segment, which is now.
                if (signals != null)
                    foreach (SpliceRequest signal in signals)
                        if (!signal.Cancel)
                            signal.OffsetSec = (signal.SpliceUtc - DateTime.UtcNow).TotalSeconds;

                double bytesPerSecond = sourceStream.WaveFormat.AverageBytesPerSecond;

                double elapsedBreakSeconds = 0;
                
                // elapsedBreakSeconds is the break time packaged before this segment. Example: a
                // 30s break with 20s left gives 10s. With no timed break, -1 is passed to the
                // encoders instead.
                if (markingBytes > 0) 
                    elapsedBreakSeconds = (markingBytes - markingBytesRemaining) / bytesPerSecond;

                foreach (HLSEncoder encoder in encoders.Values) {  
                    if (encoder.Enabled) {
                        if (markingBytes > 0) {
                            encoder.Package(markSegments, title,  markingBytes / bytesPerSecond, elapsedBreakSeconds, currentCue, signals);                        
                        }
                        else {
                            encoder.Package(markSegments, title, -1, -1, currentCue, signals);
                        }

                        foreach (IHLSOutput output in outputs.Values) {
                            if (output.Enabled) {
                                output.WritePlaylist (encoder.Name + ".m3u8", encoder.GetPlaylist (title));

                                // Write time-shifted manifests
                                foreach (TimeShiftedManifestConfig tsConfig in TimeShiftedManifests) {
                                    // A null playlist leaves the existing manifest
                                    // in place rather than overwriting it.
                                    string tsPlaylist = encoder.GetTimeShiftedPlaylist(
                                        tsConfig.EffectiveOffsetFor(encoder.VariantKey), tsConfig.WindowSize, SilenceAssetName, null);

                                    if (tsPlaylist != null) {
                                        output.WritePlaylist(encoder.Name + "_" + tsConfig.Name + ".m3u8", tsPlaylist);
                                    }
                                }
                            }
                        }
                    }
                }

                if (markingBytes > 0) {
                    // This runs after the encoders have packaged, so they see the break state from
                    // before the segment is subtracted. The segment that closes the break is still
                    // marked, and CUE-IN is recorded only after it.
                    markingBytesRemaining = markingBytesRemaining - segmentByteCount;

                    // Folding the tail can take markingBytesRemaining to exactly 0, and a short
                    // final chunk can leave it at 0 or below. Either way the break ends here.
                    if (markingBytesRemaining <= 0) {
                        markingBytes = 0;
                        markingBytesRemaining = 0;
                        markSegments = false;
                        // close the cue window: record CUE-IN and clear currentCue
                        RecordMarker("CUE-IN", 0, null, spliceEventID);
                        currentCue = null;
                    }

                }

                // segmentByteCount is reset under the mutex, so Title or MarkSegments calling
                // Package mid-segment closes a short segment early.
                segmentByteCount = 0;

                // Bookings are checked after the segment closes, so a break that fires here starts
                // marking from the next segment, not retroactively from this one.
                ProcessScheduledSplices(DateTime.UtcNow);
            }
        }
        
        public int AddEncoding(CleanStreamPrototypes.CodecProfile profile, int Bitrate)
        {
            if (profile == CodecProfile.unknown)
                return -1;
            
            string profileName;
            if (profile == CodecProfile.MP3)
            {
                profileName = "MP3";
            }
            else
            {
                FDKAAC.AACModes mode = CodecProfileLookup.ProfileToFDKMode(profile);
                profileName = mode.ToString();
            }

            string encoderName = $"{Name}_{profileName}_{Bitrate}";
            
            Logger?.Info ("[HLSPackager] -[" + Name + "] -  adding encoder " + encoderName);

            // Duplicate profile and bitrate are refused before any state changes. The encoder name
            // is built from those two values, so file names cannot collide.
            if (encoders.Values.Any (encoder => encoder.Profile == profile && encoder.Bitrate == Bitrate))
                throw new Exception ("Encoder already exists");

            HLSEncoder newEncoder = new HLSEncoder (encoderName, profile, Bitrate) {
                MediaSegmentDuration = mediaSegmentDuration,
                Id = GetNextEncoderId(),
                SegmentCount = mediaSegmentCount,
                ArchiveRetention = archiveRetention
            };

            lock (_encodeMutex) {
                // Before Init there is no source format. The encoder gets its provider lazily in
                // EncodeBytes.
                if (sourceStream != null)
                    newEncoder.Init (
                        new BufferedWaveProvider (sourceStream.WaveFormat) {
                            DiscardOnBufferOverflow = true,
                            ReadFully = false
                        });

                encoders.Add (newEncoder.Id, newEncoder);

                foreach (IHLSOutput output in outputs.Values) {
                    newEncoder.SegmentChanged += output.SegmentChangedEventHandler;
                    newEncoder.SegmentExpired += output.SegmentChangedEventHandler;
                }
            } // lock

            RefreshMasterPlaylist ();

            return newEncoder.Id;
        }

        private int GetNextEncoderId()
        {
            // Ids are the maximum plus one, so an id freed by deleting the highest entry can be
            // handed out again.
            if (encoders.Count() <= 0)
                return 1;
            return encoders.Keys.Max() + 1;
        }

        private int GetNextOutputId()
        {
            if (outputs.Count() <= 0)
                return 1;
            return outputs.Keys.Max() + 1;
        }

        public void DeleteEncoding(int encoderId)
        {
            lock (_encodeMutex) {
                if (!encoders.ContainsKey (encoderId))
                    return;

                HLSEncoder encoder = encoders [encoderId];

                Logger?.Info ("[HLSPackager] -[" + Name + "] - removing encoder " + encoder.Name);

                encoders.Remove (encoderId);
                // The encoder is disposed under the mutex, so Package cannot be using it at that
                // moment.
                encoder.Dispose ();

                foreach (IHLSOutput output in outputs.Values) {
                    output.RemovePlaylist (encoder.Name + ".m3u8");
                    // Remove any time-shifted manifests for this encoder
                    foreach (TimeShiftedManifestConfig tsConfig in TimeShiftedManifests) {
                        output.RemovePlaylist (encoder.Name + "_" + tsConfig.Name + ".m3u8");
                    }
                }
            } //lock
            RefreshMasterPlaylist ();
        }

        public void AddOutput (IHLSOutput Output)
        {
            lock (_encodeMutex) {
                Logger?.Info ("[HLSPackager] -[" + Name + "] - adding output " + Output.Name);
                Output.Id = GetNextOutputId();
                outputs.Add (Output.Id, Output);

                foreach (HLSEncoder encoder in encoders.Values) {
                    encoder.SegmentChanged += Output.SegmentChangedEventHandler;
                    encoder.SegmentExpired += Output.SegmentChangedEventHandler;
                }
            }

            RefreshMasterPlaylist ();
        }

        public void DeleteOutput (int OutputId)
        {
            lock (_encodeMutex) {
                // An unknown id throws KeyNotFoundException, unlike DeleteEncoding, which ignores
                // one.
                IHLSOutput output = outputs [OutputId];

                Logger?.Info ("[HLSPackager] -[" + Name + "] - removing output " + output.Name);

                outputs.Remove (OutputId);

                foreach (HLSEncoder encoder in encoders.Values) {
                    encoder.SegmentChanged -= output.SegmentChangedEventHandler;
                    encoder.SegmentExpired -= output.SegmentChangedEventHandler;
                }

            }

            RefreshMasterPlaylist ();
        }


        public void Play()
        {
            Enabled = true;
            Logger?.Info ("[HLSPackager] -[" + Name + "] - starting packager " + (InternallyTriggered ? "self timed" : "externally triggered"));

            RestoreArchive ();

            if (InternallyTriggered) {
                encodeTimer = new QueueTimer ();
                encodeTimer.TimerTick += () => {
                    // One tick feeds 100 ms of audio. Example: 176400 B/s gives 17640 bytes per
                    // tick.
                    EncodeBytes (MSPerEncode * sourceStream.WaveFormat.AverageBytesPerSecond / 1000);
                    return;
                };
                encodeTimer.Start ((uint)MSPerEncode, (uint)MSPerEncode);
            }
        }

        public void Stop() {
            Enabled = false;
            Logger?.Info ("[HLSPackager] -[" + Name + "] - stoping packager");
            if (encodeTimer != null) {
                encodeTimer.Stop ();
                encodeTimer = null;
            }

            PlaybackStopped?.Invoke (this, new StoppedEventArgs ());
        }

        // ---------------- Archive persistence ----------------

        private string ArchiveDirectory {
            get {
                return Path.Combine (AppDomain.CurrentDomain.BaseDirectory, "hlsarchive", SanitizeName (Name));
            }
        }

        private static string SanitizeName(string s) {
            if (string.IsNullOrEmpty (s))
                return "default";
            foreach (char c in Path.GetInvalidFileNameChars ())
                s = s.Replace (c, '_');
            return s;
        }

        private void RestoreArchive() {
            // Restore runs once per packager. A later Play after Stop does not reload the journal.
            if (!ArchivePersistenceEnabled || _archiveRestored)
                return;
            _archiveRestored = true;
            try {
                string dir = ArchiveDirectory;
                Directory.CreateDirectory (dir);
                foreach (HLSEncoder encoder in encoders.Values) {
                    // Encoders added after the first Play are not given archive persistence by
                    // this method.
                    encoder.EnableArchivePersistence (dir);
                }
                _markerJournal = new MarkerJournal (dir);
                // Only markers within archiveRetention are loaded and kept. The journal file is
                // then pruned to the same span.
                MarkerHistory = _markerJournal.Load (archiveRetention);
                _markerJournal.Prune (archiveRetention);
                Logger?.Info ($"[HLSPackager] -[{Name}] - Archive persistence enabled at {dir} (restored {MarkerHistory.Count} markers)");
                RestoreScheduledSplices();
            } catch (Exception ex) {
                Logger?.Error ($"[HLSPackager] -[{Name}] - Archive persistence init failed: {ex.Message}");
            }
        }

        /// <summary>
        /// Journal failures are logged and swallowed, so marking a break never fails because of the
        /// journal.
        /// </summary>
        private void RecordMarker(string type, double durationSec, string scte35Base64, long eventId,
            DateTime? spliceUtc = null, int revision = 0) {
            try {
                MarkerEvent evt = new MarkerEvent {
                    Utc = DateTime.UtcNow,
                    Type = type,
                    DurationSec = durationSec,
                    Scte35Base64 = scte35Base64,
                    EventId = eventId,
                    SpliceUtc = spliceUtc,
                    Revision = revision,
                };
                MarkerHistory.Add (evt);
                // Before RestoreArchive, or with persistence off, markers stay in memory only.
                _markerJournal?.Append (evt);
            } catch (Exception ex) {
                Logger?.Error ($"[HLSPackager] -[{Name}] - marker journal append failed: {ex.Message}");
            }
        }

        /// <summary>
        /// Refreshes aggregate manifests (master and any time-shifted manifests)
        /// across all enabled outputs using already-aggregated encoder segment details.
        /// </summary>
        private void RefreshMasterPlaylist()
        {
            Logger?.Info ("HLS Packager:" + Name + " - refreshing master playlist");
            string playlist = "#EXTM3U\r\n#EXT-X-VERSION:3\r\n";
            // Build unified playlist from all enabled encoders
            foreach (HLSEncoder encoder in encoders.Values) {
                if (encoder.Enabled) {
                    playlist += encoder.MasterDetails;
                }
            }

            // Write unified playlist to all enabled outputs
            foreach (IHLSOutput output in outputs.Values) {
                if (output.Enabled) {
                    output.WritePlaylist (Name + ".m3u8", playlist);
                }
            }

            // Write time-shifted master variants
            foreach (TimeShiftedManifestConfig tsConfig in TimeShiftedManifests) {
                string tsPlaylist = "#EXTM3U\r\n#EXT-X-VERSION:3\r\n";
                foreach (HLSEncoder encoder in encoders.Values) {
                    if (encoder.Enabled) {
                        // Time-shifted masters reuse each encoder's master entry with its playlist
                        // name pointed at the shifted variant.
                        tsPlaylist += encoder.MasterDetails.Replace(encoder.Name + ".m3u8", encoder.Name + "_" + tsConfig.Name + ".m3u8");
                    }
                }
                foreach (IHLSOutput output in outputs.Values) {
                    if (output.Enabled) {
                        output.WritePlaylist (Name + "_" + tsConfig.Name + ".m3u8", tsPlaylist);
                    }
                }
            }
        }

        /// <summary>
        /// Adds a time-shifted manifest that returns segments from the past.
        /// Clients can request e.g. "myencoder_replay.m3u8" to receive segments
        /// from (offset + offsetCorrection) ago.
        /// </summary>
        /// <param name="name">Manifest name (e.g. "24h"). Client requests: {encoderName}_{name}.m3u8</param>
        /// <param name="offset">How far back in time the manifest starts from now.</param>
        /// <param name="windowSize">Number of segments in the window, or -1 to use the standard window size.</param>
        public void AddTimeShiftedManifest (string name, TimeSpan offset, int windowSize = -1)
        {
            AddTimeShiftedManifest (name, offset, windowSize, TimeSpan.Zero);
        }

        public void AddTimeShiftedManifest (string name, TimeSpan offset, int windowSize, TimeSpan offsetCorrection)
        {
            AddTimeShiftedManifest (name, offset, windowSize, offsetCorrection, null);
        }

        public void AddTimeShiftedManifest (string name, TimeSpan offset, int windowSize, TimeSpan offsetCorrection, Dictionary<string, double> encoderCorrections)
        {
            AddTimeShiftedManifest (name, offset, windowSize, offsetCorrection, encoderCorrections, null);
        }

        public void AddTimeShiftedManifest(string name, TimeSpan offset, int windowSize, TimeSpan offsetCorrection,
            Dictionary<string, double> encoderCorrections, List<ManifestOffsetSchedule> schedules,
            string lastAppliedSchedule = null, string scheduleTimeZoneId = null)
        {
            if (TimeShiftedManifests.Any(m => m.Name == name))
                throw new Exception("Time-shifted manifest '" + name + "' already exists");

            if (offset > archiveRetention) {
                Logger?.Warn($"[HLSPackager] -[{Name}] - Time-shifted manifest '{name}' offset ({offset.TotalHours}h) exceeds archive retention ({archiveRetention.TotalHours}h)");
            }

            // S3 outputs count here without any OutputDirectory check.
            bool hasFileOutput = outputs.Values.OfType<HLSFileOutput>().Any(o => o.Enabled && !string.IsNullOrEmpty(o.OutputDirectory));
            bool hasS3Output = outputs.Values.OfType<HLSS3Output>().Any(o => o.Enabled);
            if (!hasFileOutput && !hasS3Output) {
                Logger?.Warn($"[HLSPackager] -[{Name}] - Time-shifted manifest '{name}' added but no enabled HLSFileOutput is configured. Archived segments older than the live window ({mediaSegmentCount} segments) will return 404.");
            }

            TimeShiftedManifestConfig tsConfig = new TimeShiftedManifestConfig(name, offset, windowSize, offsetCorrection);
            if (encoderCorrections != null) {
                tsConfig.EncoderCorrectionsSeconds = encoderCorrections;
            }
            if (schedules != null && schedules.Count > 0) {
                tsConfig.Schedules = schedules;
                tsConfig.LastAppliedSchedule = lastAppliedSchedule ?? "";
                tsConfig.ScheduleTimeZoneId = scheduleTimeZoneId ?? "";

                // Warn early if a named zone won't resolve, so the operator
                // sees it at manifest-add time rather than when a scheduled
                // transition silently never happens.
                string zoneProblem;
                ManifestOffsetSchedule.ResolveZone(tsConfig.ScheduleTimeZoneId, out zoneProblem);
                if (zoneProblem != null)
                    Logger?.Warn($"[HLSPackager] -[{Name}] - Manifest '{name}': {zoneProblem}");

                // When the caller hasn't restored prior state, a schedule
                // window already open when the manifest is added is applied
                // from the moment it is added.
                string scheduleApplied;
                // A non-null lastAppliedSchedule means state was restored, so no window is applied
                // on add.
                if (lastAppliedSchedule == null
                    && ManifestOffsetSchedule.ApplyMostRecent(tsConfig, out scheduleApplied))
                    Logger?.Info($"[HLSPackager] -[{Name}] - Schedule applied on add: {scheduleApplied}");
            }
            // Under the mutex, as Package walks the list on the encode thread.
            lock (_encodeMutex) {
                TimeShiftedManifests.Add(tsConfig);
            }

            Logger?.Info($"[HLSPackager] -[{Name}] - Added time-shifted manifest '{name}' offset={tsConfig.Offset.TotalSeconds}s correction={offsetCorrection.TotalSeconds}s windowSize={windowSize} variants={encoderCorrections?.Count ?? 0} schedules={schedules?.Count ?? 0}");

            RefreshMasterPlaylist();
        }

        public void UpdateTimeShiftedManifest(string name, TimeSpan offset, int windowSize, TimeSpan offsetCorrection)
        {
            UpdateTimeShiftedManifest(name, offset, windowSize, offsetCorrection, null);
        }

        public void UpdateTimeShiftedManifest(string name, TimeSpan offset, int windowSize, TimeSpan offsetCorrection, Dictionary<string, double> encoderCorrections)
        {
            UpdateTimeShiftedManifest(name, offset, windowSize, offsetCorrection, encoderCorrections, null);
        }

        public void UpdateTimeShiftedManifest(string name, TimeSpan offset, int windowSize, TimeSpan offsetCorrection,
            Dictionary<string, double> encoderCorrections, List<ManifestOffsetSchedule> schedules)
        {
            UpdateTimeShiftedManifest(name, offset, windowSize, offsetCorrection, encoderCorrections, schedules, null);
        }

        public void UpdateTimeShiftedManifest(string name, TimeSpan offset, int windowSize, TimeSpan offsetCorrection,
            Dictionary<string, double> encoderCorrections, List<ManifestOffsetSchedule> schedules, string scheduleTimeZoneId)
        {
            TimeShiftedManifestConfig tsConfig = TimeShiftedManifests.FirstOrDefault(m => m.Name == name);
            if (tsConfig == null)
                throw new Exception("Time-shifted manifest '" + name + "' not found");

            if (offset > archiveRetention) {
                Logger?.Warn($"[HLSPackager] -[{Name}] - Time-shifted manifest '{name}' offset ({offset.TotalHours}h) exceeds archive retention ({archiveRetention.TotalHours}h)");
            }

            tsConfig.Offset = offset;
            tsConfig.WindowSize = windowSize;
            tsConfig.OffsetCorrection = offsetCorrection;
            if (encoderCorrections != null) {
                tsConfig.EncoderCorrectionsSeconds = encoderCorrections;
            }
            if (schedules != null) {
                // A new schedule and/or zone means a new start: forget the
                // last window applied, so a window that is already open when
                // saved applies immediately.
                string effectiveZone = scheduleTimeZoneId ?? tsConfig.ScheduleTimeZoneId ?? "";
                bool scheduleDefChanged = ManifestOffsetSchedule.CanonicalString(schedules)
                    != ManifestOffsetSchedule.CanonicalString(tsConfig.Schedules);
                bool zoneChanged = effectiveZone != (tsConfig.ScheduleTimeZoneId ?? "");
                if (scheduleDefChanged || zoneChanged)
                {
                    tsConfig.Schedules = schedules;
                    tsConfig.ScheduleTimeZoneId = effectiveZone;
                    tsConfig.LastAppliedSchedule = "";
                    string zoneProblem;
                    ManifestOffsetSchedule.ResolveZone(effectiveZone, out zoneProblem);
                    if (zoneProblem != null)
                        Logger?.Warn($"[HLSPackager] -[{Name}] - Manifest '{name}': {zoneProblem}");
                    string scheduleApplied;
                    if (ManifestOffsetSchedule.ApplyMostRecent(tsConfig, out scheduleApplied))
                        Logger?.Info($"[HLSPackager] -[{Name}] - Schedule applied on update: {scheduleApplied}");
                }
            }

            Logger?.Info($"[HLSPackager] -[{Name}] - Updated time-shifted manifest '{name}' offset={tsConfig.Offset.TotalSeconds}s correction={offsetCorrection.TotalSeconds}s windowSize={windowSize} variants={encoderCorrections?.Count ?? 0} schedules={tsConfig.Schedules?.Count ?? 0} zone={(string.IsNullOrEmpty(tsConfig.ScheduleTimeZoneId) ? "server-local" : tsConfig.ScheduleTimeZoneId)}");

            RefreshMasterPlaylist();
        }

        public void RemoveTimeShiftedManifest(string name)
        {
            TimeShiftedManifestConfig tsConfig = TimeShiftedManifests.FirstOrDefault(m => m.Name == name);
            if (tsConfig == null)
                return;

            lock (_encodeMutex) {
                TimeShiftedManifests.Remove(tsConfig);
            }

            Logger?.Info($"[HLSPackager] -[{Name}] - Removed time-shifted manifest '{name}'");

            // Remove the manifest from every output — only the generated
            // playlists go.
            foreach (IHLSOutput output in outputs.Values) {
                output.RemovePlaylist (Name + "_" + name + ".m3u8");
                foreach (HLSEncoder encoder in encoders.Values) {
                    output.RemovePlaylist (encoder.Name + "_" + name + ".m3u8");
                }
            }

            RefreshMasterPlaylist();
        }

        /// <summary>
        /// Sets the archive retention period for a specific encoder.
        /// </summary>
        /// <param name="encoderId">The ID of the encoder.</param>
        /// <param name="retention">The retention period for this encoder's archive.</param>
        public void SetEncoderArchiveRetention (int encoderId, TimeSpan retention) {
            lock (_encodeMutex) {
                if (!encoders.ContainsKey (encoderId))
                    throw new Exception ($"Encoder {encoderId} not found");

                encoders [encoderId].ArchiveRetention = retention;
                Logger?.Info ($"[HLSPackager] -[{Name}] - Set encoder {encoders[encoderId].Name} archive retention to {retention.TotalHours}h");
            }
        }
        
        public void Init(IWaveProvider waveProvider)
        {
            WaveFormat waveFormat = waveProvider.WaveFormat;
            
            // Float input is turned into 16-bit PCM first, because the check below accepts only
            // 16-bit PCM.
            if (waveFormat.Encoding == WaveFormatEncoding.IeeeFloat) {
                waveProvider = waveProvider.ToSampleProvider ().ToWaveProvider16 ();
                waveFormat = waveProvider.WaveFormat;
            }
            
            // Accepted input is 16-bit PCM with at most 7 channels, at one of the listed sample
            // rates. Anything else throws before any state is changed.
            if (waveFormat.BitsPerSample != 16 
                || waveFormat.Channels > 7 
                || waveFormat.Encoding != WaveFormatEncoding.Pcm 
                || (waveFormat.SampleRate != 8000 
                    && waveFormat.SampleRate != 11025 
                    && waveFormat.SampleRate != 12000
                    && waveFormat.SampleRate != 16000
                    && waveFormat.SampleRate != 22050
                    && waveFormat.SampleRate != 24000
                    && waveFormat.SampleRate != 32000
                    && waveFormat.SampleRate != 44100
                    && waveFormat.SampleRate != 48000
                    && waveFormat.SampleRate != 64000
                    && waveFormat.SampleRate != 88200
                    && waveFormat.SampleRate != 96000)) {
                    Logger?.Error ("[HLSPackager] -[" + Name + "] - Source Wave format not supported");
                    throw new FormatException ("Wave Format of source not supported");
            }
                        
            
            sourceStream = waveProvider;

            // Bytes per segment come from AverageBytesPerSecond. Example: 16-bit stereo 48kHz is
            // 192000 B/s, so a 5s segment is 960000 bytes.
            inputBytesPerSegment = (int)(sourceStream.WaveFormat.AverageBytesPerSecond * mediaSegmentDuration.TotalSeconds);
            readBuffer = new byte[inputBytesPerSegment];
            
            foreach (HLSEncoder encoder in encoders.Values) {
                // Each encoder gets its own buffer in the source format, after any float
                // conversion.
                encoder.Init (new BufferedWaveProvider (waveProvider.WaveFormat) {
                    DiscardOnBufferOverflow = true,
                    ReadFully=false
                });    
            }
        }
        
        public void MarkSegmentsTillTime(DateTime end)
        {
            // end is compared with local time, so a UTC DateTime passed here is off by the zone
            // offset.
            MarkSegmentsForPeriod(end - DateTime.Now);
        }
        
        public void MarkSegmentsForPeriod(int periodMs)
        {
            MarkSegmentsForPeriod(TimeSpan.FromMilliseconds(periodMs));
        }
        
        public void MarkSegmentsForPeriod(TimeSpan period)
        {
            MarkSegmentsForPeriod(period, null);
        }

        public void MarkSegmentsForPeriod(TimeSpan period, uint? eventId)
        {
            // A zero or negative period does nothing. That includes MarkSegmentsTillTime with an
            // end that has already passed.
            if (period <= TimeSpan.Zero)
                return;

            // A break shorter than one segment is refused here, and MarkSegments is left as it
            // was.
            if (!BreakIsRepresentable(period, "CUE"))
                return;

            MarkSegments = true;
            ArmBreak(period, eventId);
        }

        /// <summary>
        /// Smallest break the packager can express in a manifest: one
        /// segment. A break shorter than its segment has no boundary to
        /// end on, so the media and the manifest would disagree.
        /// </summary>
        public TimeSpan MinimumBreak {
            get { return mediaSegmentDuration; }
        }

        /// <summary>
        /// Refuses a break shorter than one segment, logging why.
        /// </summary>
        private bool BreakIsRepresentable(TimeSpan period, string context)
        {
            // A non-positive segment duration turns this check off and accepts any break.
            if (mediaSegmentDuration <= TimeSpan.Zero || period >= mediaSegmentDuration)
                return true;

            Logger?.Error($"[HLSPackager] -[{Name}] - {context} refused: a {period.TotalSeconds:F3}s break is "
                + $"shorter than the {mediaSegmentDuration.TotalSeconds:F3}s segment, so it cannot sit "
                + "between two segment boundaries — the manifest would carry a truncated segment. "
                + "Durations on the CUE and SPLICE keys are milliseconds; "
                + $"{period.TotalMilliseconds:F0} may have been meant as seconds "
                + $"({period.TotalMilliseconds:F0}000 rather than {period.TotalMilliseconds:F0}).");
            return false;
        }

        /// <summary>
        /// Starts marking segments for a break of the given length and
        /// records its CUE-OUT. An event id is allocated when none is given.
        /// </summary>
        private void ArmBreak(TimeSpan period, uint? eventId)
        {
            Logger?.Info ("HLS Packager:" + Name + " - Begin marking segments for " + period.TotalSeconds.ToString ("f2"));
            // The break length is counted in input bytes, so it ends on bytes packaged rather than
            // on wall-clock time. Example: a 30s break at 176400 B/s is 5292000 bytes, about six
            // 5s segments.
            markingBytes = (int)(period.TotalSeconds * sourceStream.WaveFormat.AverageBytesPerSecond);
            markingBytesRemaining = markingBytes;

            // An explicit id is kept even if it clashes with an auto-allocated one. AvailNum keeps
            // only the low 8 bits of the id.
            spliceEventID = eventId ?? AllocateSpliceEventId();

            currentCue = new SpliceRequest
            {
                EventId = spliceEventID,
                OutOfNetwork = true,
                DurationSec = period.TotalSeconds,
                OffsetSec = 0,
                SpliceUtc = DateTime.UtcNow,
                AvailNum = (byte)(spliceEventID & 0xFF),
            };
            RecordMarker("CUE-OUT", period.TotalSeconds, currentCue.BuildTimeless().EncodeToBase64(), spliceEventID);
        }

        public void EncodeBytes(int ByteCount)
        {
            while (ByteCount > 0 && sourceStream != null) {
                // Segment boundary: normally inputBytesPerSegment bytes. While
                // a break is being marked the final chunk may be a smaller
                // remainder, so the segment closes where the break ends.
                int segmentSize = Math.Min (inputBytesPerSegment,
                    markingBytesRemaining > 0 ? markingBytesRemaining : inputBytesPerSegment);

                // Tail fold: when the break has more than one segment left and what would remain
                // after this segment is under 18% of a segment, the whole remainder becomes this
                // segment. Example at 5s segments of 16-bit stereo 44.1kHz (176400 B/s, 882000 B
                // per segment): 5.5s remaining is 970200 B, the 88200 B tail is under 158760 B, so
                // segmentSize becomes 970200.
                if (markingBytesRemaining > inputBytesPerSegment
                    && markingBytesRemaining - inputBytesPerSegment < inputBytesPerSegment * MaxBreakTailFraction)
                {
                    // The break would end with a straggling remainder — too
                    // short to be worth a segment of its own — so let the
                    // break finish inside the segment in progress. The
                    // segment runs long, but the break does not land
                    // half-packaged on top of the next one.
                    segmentSize = markingBytesRemaining;
                }

                int bytesToRead = Math.Min (ByteCount, segmentSize - segmentByteCount);
                // Never request more than readBuffer can hold.
                bytesToRead = Math.Min (bytesToRead, readBuffer.Length);

                int bytesRead = sourceStream.Read (readBuffer, 0, bytesToRead);
                ByteCount -= bytesRead;
                segmentByteCount += bytesRead;
                // A short read still counts only the bytes actually read. If the source keeps
                // returning 0, ByteCount never drops and the loop keeps calling Read.
                if (bytesRead != bytesToRead)
                    Logger?.Error ("[HLSPackager] -[" + Name + "] - Input buffer underfilled");

                // Under the mutex, as encoders are added and deleted under it.
                lock (_encodeMutex) {
                    foreach (HLSEncoder encoder in encoders.Values) {
                        // override set input provider.
                        if (encoder.SourceProvider == null)
                            encoder.Init (new BufferedWaveProvider (sourceStream.WaveFormat) {
                                DiscardOnBufferOverflow = true,
                                ReadFully = false
                            });

                        if (encoder.Enabled) {
                            ((BufferedWaveProvider)encoder.SourceProvider).AddSamples (readBuffer, 0, bytesRead);
                            encoder.EncodeBytes (bytesRead);
                        }
                    }
                }

                // Package runs only once the segment is full. An underfilled Read leaves
                // segmentByteCount short, and the loop reads again with whatever ByteCount is
                // left.
                if (segmentByteCount >= segmentSize) {
                    Package ();
                }
            }
        }

        public void FlushOutputs(TimeSpan timeout)
        {
            DateTime deadline = DateTime.UtcNow + timeout;
            List<IHLSOutput> snapshot;
            lock (_encodeMutex) {
                snapshot = outputs.Values.ToList();
            }

            foreach (IHLSOutput output in snapshot) {
                IFlushableHLSOutput flushable = output as IFlushableHLSOutput;
                if (flushable != null) {
                    // All outputs share one deadline. Once it passes, later outputs are flushed
                    // with zero time left.
                    TimeSpan remaining = deadline - DateTime.UtcNow;
                    if (remaining < TimeSpan.Zero)
                        remaining = TimeSpan.Zero;
                    if (flushable.Flush(remaining))
                        Logger?.Info ("[HLSPackager] -[" + Name + "] - output " + output.Name + " flushed");
                }
            }
        }

        public void Dispose()
        {     
            Logger?.Info ("[HLSPackager] -[" + Name + "] -  Disposing");
            Stop ();
            // Stop comes first, so no timer tick queues new writes while outputs flush within the
            // 5s budget.
            FlushOutputs(TimeSpan.FromSeconds(5));
            foreach (HLSEncoder encoder in encoders.Values) {
                // With the journals on, the archive comes back at the next start, so the outputs
                // keep its segments instead of deleting them as the encoder shuts down.
                if (_archiveRestored)
                    foreach (IHLSOutput output in outputs.Values)
                        encoder.SegmentExpired -= output.SegmentChangedEventHandler;
                encoder.Dispose ();
            }
        }
        
        public void SetMetadata(string key, string value)
        {
            switch(key.ToUpperInvariant()) {
                case "CUE": {
                    // CUE on: mark the following breakMS with a cue state
                    if (value.ToUpperInvariant().StartsWith("TRUE"))
                    {
                        MarkSegments = true;
                    } else {
                        // A CUE value that cannot be parsed, such as "FALSE", ends the break, the
                        // same as "0".
                        if (value == "0" || !double.TryParse (value, out double breakMS)) {
                            MarkSegments = false;
                        } else {
                            // The value is milliseconds truncated to an int. Values below one
                            // segment are refused with a log.
                            MarkSegmentsForPeriod ((int)breakMS);
                        }
                    }
                    AddToHistory(key, value);
                    break;
                }
                case "SPLICE": {
                    HandleSpliceMetadata(value);
                    AddToHistory(key, value);
                    break;
                }
                case "TITLE": {
                    Title = value;
                    AddToHistory(key, value);
                    break;
                }
            }
        }

        /// <summary>
        /// The SPLICE key drives scheduled splices. Values are a
        /// semicolon or ampersand separated list of key=value pairs:
        /// 
        ///   SPLICE=ACTION=OUT;ID=44012;AT=2025-01-21T10:30:00Z;DURATION=30000
        /// 
        /// ACTION (default OUT) classifies what the line does:
        /// 
        ///   OUT     — book, or update an existing booking of the same ID. AT is an ISO
        ///             timestamp (UTC) for the cue time OR IN is milliseconds from now.
        ///             DURATION is milliseconds, or 0 if not to be predetermined (open ended.)
        ///             ANNOUNCE, AVAIL and PROGRAM are optional.
        ///   CANCEL  — drop the booking with this ID, retract the announcement
        ///             downstream if it has already gone out.
        ///   IN      — stop marking segments, the same as a CUE=FALSE line.
        /// 
        /// An unknown ACTION is skipped with a warning.
        /// </summary>
        private void HandleSpliceMetadata(string value)
        {
            if (string.IsNullOrWhiteSpace(value))
                return;

            Dictionary<string, string> fields = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            foreach (string part in value.Split(new[] { ';', '&' }, StringSplitOptions.RemoveEmptyEntries))
            {
                int eq = part.IndexOf('=');
                // Parts without '=', or with the '=' first, are ignored. A key given twice takes
                // its last value.
                if (eq > 0)
                    fields[part.Substring(0, eq).Trim()] = part.Substring(eq + 1).Trim();
            }

            string action;
            if (!fields.TryGetValue("ACTION", out action) || string.IsNullOrEmpty(action))
                action = "OUT";
            action = action.ToUpperInvariant();

            uint eventId = 0;
            if (fields.TryGetValue("ID", out string idText))
                uint.TryParse(idText, out eventId);

            switch (action)
            {
                case "CANCEL":
                    if (eventId == 0)
                    {
                        Logger?.Warn($"[HLSPackager] -[{Name}] - SPLICE CANCEL ignored: no usable ID in \"{value}\"");
                        break;
                    }
                    CancelSplice(eventId);
                    break;

                case "IN":
                    // Ends the current break.
                    MarkSegments = false;
                    break;

                case "OUT":
                    if (eventId == 0)
                    {
                        Logger?.Warn($"[HLSPackager] -[{Name}] - SPLICE OUT ignored: an ID is required so the booking can be updated or cancelled later (\"{value}\")");
                        break;
                    }

                    DateTime cueAt;
                    if (fields.TryGetValue("AT", out string atText) && !string.IsNullOrEmpty(atText))
                    {
                        if (!TryParseSpliceTime(atText, out cueAt))
                        {
                            Logger?.Warn($"[HLSPackager] -[{Name}] - SPLICE OUT ignored: cannot parse AT=\"{atText}\"");
                            // These early returns skip the AddToHistory call in SetMetadata. The
                            // break statements in the other cases do not skip it.
                            return;
                        }
                    }
                    else if (fields.TryGetValue("IN", out string inText) && !string.IsNullOrEmpty(inText))
                    {
                        // IN is milliseconds from now.
                        if (!double.TryParse(inText, NumberStyles.Float, CultureInfo.InvariantCulture, out double delayMs))
                        {
                            Logger?.Warn($"[HLSPackager] -[{Name}] - SPLICE OUT ignored: cannot parse IN=\"{inText}\"");
                            return;
                        }
                        cueAt = DateTime.UtcNow.AddMilliseconds(delayMs);
                    }
                    else
                    {
                        Logger?.Warn($"[HLSPackager] -[{Name}] - SPLICE OUT ignored: needs AT or IN (\"{value}\")");
                        return;
                    }

                    double durationMs = ParseDouble(fields, "DURATION", 0);
					double lead = ParseDouble(fields, "ANNOUNCE", 0);

                    ScheduledSplice booking = ScheduleSplice(eventId, cueAt, durationMs / 1000.0, lead / 1000.0);
                    if (booking != null)
                    {
                        // AVAIL and PROGRAM are cast without range checks. They are applied even
                        // when the booking was only refreshed.
                        booking.AvailNum = (byte)ParseDouble(fields, "AVAIL", 0);
                        booking.UniqueProgramId = (ushort)ParseDouble(fields, "PROGRAM", 0);
                    }
                    break;

                default:
                    Logger?.Warn($"[HLSPackager] -[{Name}] - SPLICE ignored: unknown ACTION \"{action}\"");
                    break;
            }
        }

        private static double ParseDouble(Dictionary<string, string> fields, string name, double fallback)
        {
            return fields.TryGetValue(name, out string text)
                && double.TryParse(text, NumberStyles.Float, CultureInfo.InvariantCulture, out double parsed)
                ? parsed : fallback;
        }

        /// <summary>
        /// Parses the cue time of a SPLICE booking: a number of ten or more
        /// digits is read as unix epoch milliseconds, anything else as a
        /// timestamp (interpreted as UTC when no offset is given).
        /// </summary>
        private static bool TryParseSpliceTime(string text, out DateTime utc)
        {
            // Ten or more digits are read as epoch milliseconds. Shorter numbers fall through to
            // timestamp parsing.
            if (long.TryParse(text, out long unix) && text.Length >= 10)
            {
                utc = new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddMilliseconds(unix);
                return true;
            }
            if (DateTime.TryParse(text, CultureInfo.InvariantCulture,
                DateTimeStyles.AdjustToUniversal | DateTimeStyles.AssumeUniversal, out DateTime parsed))
            {
                utc = DateTime.SpecifyKind(parsed, DateTimeKind.Utc);
                return true;
            }
            utc = default;
            return false;
        }

        private void AddToHistory(string key, string value)
        {
            MetadataHistory.Enqueue (new Tuple<DateTime, string, string> (DateTime.Now, key, value));
            
            // Besides its 7-unit time limit, the history is capped at 50 entries, with the oldest
            // dropped first.
            while (MetadataHistory.Count > 50) {
                MetadataHistory.Dequeue();
            }
        }

        public string GetMetadata(string key)
        {
            switch(key.ToUpperInvariant()) {
                case "CUE": {
                    // Only the on or off state is returned, not the time left in the break.
                    return MarkSegments.ToString();
                }
                case "SPLICE": {
                    return JsonConvert.SerializeObject(GetScheduledSplices().Select(s => new
                    {
                        s.EventId,
                        StartUtc = s.StartUtc.ToString("o"),
                        s.DurationSec,
                        s.Announced,
                        s.Revision,
                        SecondsUntil = Math.Round(s.SecondsUntil, 3),
                    }));
                }
                case "TITLE": {
                    return Title;
                }
            }
            return "";
        }
        
        public void SetMetadata(Dictionary<string, string> metadata)
        {
            foreach(KeyValuePair<string,string> kvp in metadata) {
                SetMetadata(kvp.Key, kvp.Value);
            }
        }
    }
}
