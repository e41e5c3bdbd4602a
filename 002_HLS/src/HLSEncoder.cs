using CleanStreamPrototypes;
using FDKAAC;
using HLS.SCTE35;
using log4net;
using LameDLLWrap;
using Newtonsoft.Json;
using Newtonsoft.Json.Converters;
using NAudio.Wave;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text;
using System.Timers;

namespace HLS
{
    public class HLSEncoder : IEncoder, IDisposable
    {
		private bool disposed = false;

		private DateTime Start;
		private byte[] segmentBuffer;
        private int segmentBufferPosition = 0;
        // Per-segment totals, used to tell a segment with real content from one that holds
        // no completed codec frame.
        private int segmentInputBytes = 0;          // input bytes consumed since last Package()
        private int segmentFrameCount = 0;          // complete codec frames since last Package()
        private TimeSpan Runtime = TimeSpan.Zero;
        private IWaveProvider waveProvider;

        // Set once the first cue has been emitted into a segment, so that subsequent segments
        // carry CUE-CONT / CUE-IN tags for the remainder of the signalled overlay.
        private bool markingSegments = false;

        // Cue section of the break currently being marked; carried on the continuation tags
        // until the break ends.
        private SpliceInfoSection currentCueSection = null;

        // ---------- Timing mechanics (segments and manifest) ----------
        // PTS position of the next segment to be produced, in seconds since the source started
        // emitting frames. Advances by the actual encoded duration of each segment; never
        // derived from the wall clock.
        private double ptsClockSec = 0d;
        // UTC instant that PTS zero maps to. Anchored on the first Package() call after Init.
        private DateTime? mediaEpochUtc = null;
        // Smoothed offset of live media time from the server clock (seconds). Slewed only, so
        // segment wall-clock timestamps follow clock steps gradually instead of jumping.
        private double wallOffsetEmaSec = 0d;
        // Weight of each new reading in the slew.
        private const double WallOffsetSmoothing = 0.02;
        // Running EXT-X-DISCONTINUITY-SEQUENCE value served for this entry (see AssignTimeShiftSequence).
        private long liveDiscontinuitySequence = 0;

        // Numbers measured from the encoded stream itself, so the master playlist advertisement is
        // derived from the content: BANDWIDTH from the fastest segment, AVERAGE-BANDWIDTH from the totals.
        private double observedPeakBps = 0d;
        private double observedTotalBytes = 0d;
        private double observedTotalSeconds = 0d;

        #region Events
        public event EventHandler<SegmentChangedEventArgs> SegmentChanged;
        /// <summary>
        /// Occurs when a segment has expired and is being removed from the playlist.
        /// </summary>
        public event EventHandler<SegmentChangedEventArgs> SegmentExpired;
        #endregion
        #region Constructors
        public HLSEncoder(string Name, CodecProfile profile, int Bitrate)
        {
            HLSPackager.Logger?.Info($"[HLSEncoder] - {Name} - Created");

            this.MediaSegmentDuration = TimeSpan.FromSeconds(5); // Start of 5 seconds default
            this.Name = Name;
            this.profile = profile;
            this.bitrate = Bitrate;

            ConfigureEncoder();
            Enabled = true;

            // Wire segment expired event
            ArchiveIndex.SegmentExpired += (object sender, SegmentExpiredEventArgs args) =>
            {
                // The archive reports only an index, so subscribers receive a segment carrying
                // SegmentIndex alone.
                SegmentExpired?.Invoke(this, new SegmentChangedEventArgs
                {
                    ChangeType = ChangeType.Removed,
                    Segment = new HLSSegment { SegmentIndex = args.SegmentIndex }
                });
            };
        }

        #endregion

        #region Properties
        public static ILog Logger { get; set; }
        public string Name { get; internal set; }

        public int Id { get; set; } = -1;
        public bool Enabled { get; internal set; } = true;

        private TimeSpan _mediaSegmentDuration = TimeSpan.FromSeconds(5);
        public TimeSpan MediaSegmentDuration
        {
            get { return _mediaSegmentDuration; }
            internal set
            {
                // An equal value returns early, so the silence asset is not regenerated
                // needlessly.
                if (_mediaSegmentDuration == value)
                    return;

                _mediaSegmentDuration = value;

                // Regenerate the silence asset whenever duration changes so a gap fill matches
                // the new cadence. No-op if waveProvider/Init hasn't run yet.
                if (waveProvider != null)
                    GenerateSilenceAsset(waveProvider.WaveFormat);
            }
        }
        private TimeSpan archiveRetention = TimeSpan.FromHours(24);
        [JsonIgnore]
        public TimeSpan ArchiveRetention
        {
            get => archiveRetention;
            set
            {
                archiveRetention = value;
                ArchiveIndex.RetentionDuration = value;
            }
        }
        public double ArchiveRetentionHours
        {
            get => ArchiveRetention.TotalHours;
            set => ArchiveRetention = TimeSpan.FromHours(value);
        }
        private int segmentCount = 10;
        public int SegmentCount
        {
            get => segmentCount;
            set
            {
                if (segmentCount == value) return;
                int oldValue = segmentCount;
                segmentCount = value;
                
                // Adjust queue if new count is smaller (remove oldest segments immediately)
                if (value < oldValue && CurrentSegments.Count > value)
                {
                    int toRemove = CurrentSegments.Count - value;
                    HLSPackager.Logger?.Info($"[HLSEncoder] - {Name} - SegmentCount decreased from {oldValue} to {value}. Removing {toRemove} oldest segments from manifest.");
                    
                    for (int i = 0; i < toRemove; i++)
                    {
                        if (CurrentSegments.Count > 0)
                        {
                            var segment = CurrentSegments.Dequeue();
                            OldSegments.Enqueue(segment);

                            // Keep OldSegments bounded; the playlist only reads CurrentSegments.
                            if (OldSegments.Count > value)
                                OldSegments.Dequeue();
                        }
                    }
                }
                else if (value > oldValue)
                {
                    // If count increased, we'll naturally fill up as new segments come in
                    HLSPackager.Logger?.Info($"[HLSEncoder] - {Name} - SegmentCount increased from {oldValue} to {value}. New segments will be added as they are created.");
                }
            }
        }
        /// <summary>
        /// Index of the most recently created segment for the current run (0 on a fresh start).
        /// When a persistence journal is restored (see EnableArchivePersistence) this resumes at
        /// the last persisted segment's index, so a packager restart does not renumber segments
        /// that were already published.
        /// </summary>
        [JsonIgnore]
		public int CurrentSegmentIndex { get; private set; } = 0;

        /// <summary>
        /// Points this encoder's segment archive at a run-independent journal directory for the
        /// given variant, restoring any segments younger than the retention window. Call before
        /// the encoding thread starts.
        /// </summary>
        internal void EnableArchivePersistence(string packagerArchiveDir)
        {
            try
            {
                _segmentJournal = new SegmentJournal(packagerArchiveDir, VariantKey);
                // Load runs before Prune, so segments older than retention are never restored even
                // if they are still on disk.
                var restored = _segmentJournal.Load(archiveRetention);
                if (restored.Count > 0)
                {
                    ArchiveIndex.Restore(restored);
                    // The last restored entry is taken as the newest one.
                    CurrentSegmentIndex = restored[restored.Count - 1].SegmentIndex;
                    HLSPackager.Logger?.Info($"[HLSEncoder] - {Name} - Restored {restored.Count} archived segments from journal (resuming at index {CurrentSegmentIndex})");
                }
                _segmentJournal.Prune(archiveRetention);
            }
            catch (Exception ex)
            {
                HLSPackager.Logger?.Error($"[HLSEncoder] - {Name} - Archive persistence init failed: {ex.Message}");
                _segmentJournal = null;
            }
        }
        /// <summary>
        /// Timestamped segments which make up the list of segments in our HLS stream.
        /// </summary>
        [JsonIgnore]
        public Queue<HLSSegment> CurrentSegments = new Queue<HLSSegment>();
        /// <summary>
        /// These used to be packaged into our stream, but the segments have now expired.
        /// </summary>
        [JsonIgnore]
        public Queue<HLSSegment> OldSegments = new Queue<HLSSegment>();

        /// <summary>
        /// Playback-addressable memory of every segment still within the retention window.
        /// Unlike CurrentSegments (the fixed live window) this holds the full retention window,
        /// which is what UTC time-shifted lookups resolve against.
        /// </summary>
        [JsonIgnore]
        public SegmentArchiveIndex ArchiveIndex { get; private set; } = new SegmentArchiveIndex();

        /// <summary>
        /// Run-independent journal for the ArchiveIndex, wired by EnableArchivePersistence.
        /// </summary>
        [JsonIgnore]
        private SegmentJournal _segmentJournal;

        private FDKAAC.IAudioEncoder Encoder { get; set; }

        // Pre-encoded silence asset for filling gaps in a time-shifted view (see
        // TimeShiftPlaylist). Generated to match the encoder profile/bitrate.
        [JsonIgnore]
        public byte[] SilenceAssetData { get; private set; }
        [JsonIgnore]
        public string SilenceAssetName { get; private set; }
        [JsonIgnore]
        public double SilenceAssetSeconds { get; private set; }

        public string VariantKey
        {
            get
            {
                try
                {
                    // For example, MP3 at Bitrate 128000 gives "MP3_128000". The journal directory
                    // is keyed on this, so changing profile or bitrate points at a different
                    // journal.
                    string mode = Profile == CodecProfile.MP3
                        ? "MP3"
                        : Profile != CodecProfile.undefined
                            ? CodecProfileLookup.ProfileToFDKMode(Profile).ToString()
                            : "undefined";
                    return $"{mode}_{Bitrate}";
                }
                catch
                {
                    return $"{Profile}_{Bitrate}";
                }
            }
        }

        [JsonIgnore]
        public IWaveProvider SourceProvider => waveProvider;

        /// <summary>
        /// EXT-X-STREAM-INF entry advertised for this variant in the master playlist. BANDWIDTH is
        /// the measured peak rate (or 1.05x the configured bitrate before any measurement), and
        /// AVERAGE-BANDWIDTH the measured average once segments have been produced.
        /// </summary>
        [JsonIgnore]
        public string MasterDetails
        {
            get
            {
                if (Profile == CodecProfile.undefined)
                    return "ERROR";

                string codecsConfig;
                // Relies on every AAC profile ordering below MP3 in CodecProfile, and on Encoder
                // being an AacEncoder in that case.
                if (Profile < CodecProfile.MP3)
                    codecsConfig = ((int)Common.AACAOTMap[((AacEncoder)Encoder).Mode]).ToString();
                else if (Profile == CodecProfile.MP3)
                    codecsConfig = "34";
                else
                    codecsConfig = "34";

                var c = CultureInfo.InvariantCulture;
                int declared = Encoder != null ? Encoder.BitRate : 0;
                // BANDWIDTH: the measured peak. No measurement yet (fresh start):
                // 1.05x configured so the variant is still listed.
                string peak = observedPeakBps > 0d
                    ? ((int)Math.Ceiling(observedPeakBps)).ToString(c)
                    : ((int)Math.Ceiling(declared * 1.05)).ToString(c);

                string averageAttr = observedTotalSeconds > 0d
                    ? ",AVERAGE-BANDWIDTH=" + ((int)Math.Round(observedTotalBytes * 8d / observedTotalSeconds)).ToString(c)
                    : "";

                // No RESOLUTION attribute: this is an audio-only stream.
                return "#EXT-X-STREAM-INF:BANDWIDTH=" + peak + averageAttr
                    + ",CODECS=\"mp4a.40." + codecsConfig + "\"\r\n" + Name + ".m3u8\r\n";
            }
        }

        [JsonConverter(typeof(StringEnumConverter))]
        private CodecProfile profile = CodecProfile.undefined;
        public CodecProfile Profile
        {
            set
            {
                if (profile != value)
                {
                    profile = value;
                    ConfigureEncoder();
                }
            }
            get => profile;
        }

        private int bitrate = -1;
        public int Bitrate
        {
            set
            {
                if (bitrate != value)
                {
                    bitrate = value;
                    ConfigureEncoder();
                }
            }
            get => bitrate;
        }
        #endregion
        public void ConfigureEncoder()
        {
            // Nothing happens until both profile and a positive bitrate are set. The constructor
            // sets the fields directly, so this runs once there.
            if (Profile != CodecProfile.undefined && bitrate > 0)
            {
                if (Enabled)
                {
                    Enabled = false;
                }

                // The encoder being replaced releases its native resources first.
                this.Encoder?.Dispose();
                if (Profile == CodecProfile.MP3)
                    this.Encoder = new Mp3Encoder(Bitrate, useVBR: false);
                else
                    this.Encoder = new AacEncoder(CodecProfileLookup.ProfileToFDKMode(profile), bitrate, useVBR: false)
                    {
                        // ADTS framing, so each frame carries its own header.
                        TransportMux = FDKAAC.TransportMux.ADTS
                    };

                // Before Init there is no source, so the encoder is initialised later by Init.
                if (SourceProvider != null)
                {
                    Encoder.Init(SourceProvider);
                    GenerateSilenceAsset(SourceProvider.WaveFormat);
                }
            }
        }
        public void Init(IWaveProvider waveProvider)
        {
            this.waveProvider = waveProvider;
            // Sized in source PCM bytes for two segment durations, not in encoded bytes. For
            // example, 5 s at 176400 B/s gives 1,764,000 bytes per buffer. A BlockCopy past the
            // end throws and is caught in EncodeBytes, which ends that call.
            int segmentBufferSize = (int)(2 * MediaSegmentDuration.TotalSeconds * waveProvider.WaveFormat.AverageBytesPerSecond);
            segmentBuffer = new byte[segmentBufferSize];
            Start = DateTime.Now;
            Runtime = TimeSpan.Zero;
            // The new buffer starts empty, so output buffered before the restart is dropped.
            segmentBufferPosition = 0;
            segmentInputBytes = 0;
            segmentFrameCount = 0;
            // Reset the mapping so a restart gets a fresh epoch instead of a stale one
            // from the previous run.
            mediaEpochUtc = null;

            // SourceProvider returns the waveProvider assigned above, so the encoder binds to the
            // new source.
            Encoder.Init(SourceProvider);
            GenerateSilenceAsset(waveProvider.WaveFormat);
        }

        private void GenerateSilenceAsset(WaveFormat format)
        {
            try
            {
                int segmentBytes = (int)(format.AverageBytesPerSecond * MediaSegmentDuration.TotalSeconds);

                // Pad the source so the encoder still has input for the frames it holds back
                // once the segment's worth of samples has been consumed.
                int padBytes = format.BlockAlign * 4096;
                int totalBytes = segmentBytes + padBytes;

                byte[] silenceBytes = new byte[totalBytes]; // zeros = silence

                var tempSource = new BufferedWaveProvider(format)
                {
                    DiscardOnBufferOverflow = false,
                    ReadFully = false,
                    BufferLength = totalBytes + 1024
                };
                tempSource.AddSamples(silenceBytes, 0, silenceBytes.Length);

                FDKAAC.IAudioEncoder tempEncoder;
                string ext = "";

                if (Profile == CodecProfile.MP3)
                {
                    tempEncoder = new LameDLLWrap.Mp3Encoder(Bitrate, false);
                    ext = ".mp3";
                }
                else
                {
                    tempEncoder = new FDKAAC.AacEncoder(CodecProfileLookup.ProfileToFDKMode(Profile), Bitrate, false)
                    {
                        TransportMux = FDKAAC.TransportMux.ADTS
                    };
                    ext = ".aac";
                }

                tempEncoder.Init(tempSource);

                byte[] result;
                using (var ms = new MemoryStream())
                {
                    // Leading ID3v2 private PTS frame, matching every other segment.
                    byte[] silenceId3 = new ID3v2Tag
                    {
                        Frames = { new HLSPRIVID3Frame { TimeStamp = TimeSpan.Zero } }
                    }.GetBytes();
                    ms.Write(silenceId3, 0, silenceId3.Length);

                    int consumed = 0;
                    int frameCount = 0;
                    int safety = 10000;
                    // Counts consumed input, not output. The safety counter caps the loop at 10000
                    // iterations if the encoder keeps consuming without finishing.
                    while (consumed < segmentBytes && safety-- > 0)
                    {
                        int bytesProduced = 0;
                        int bytesConsumed = 0;
                        byte[] outBuffer = tempEncoder.EncodeFrame(ref bytesProduced, ref bytesConsumed, false);

                        // Both zero means the encoder is starved or finished, so stop rather than
                        // spin.
                        if (bytesConsumed == 0 && bytesProduced == 0)
                            break;

                        consumed += bytesConsumed; // consumed input advances by frame duration
                        if (bytesProduced > 0)
                        {
                            ms.Write(outBuffer, 0, bytesProduced);
                            frameCount++;
                        }
                    }

                    result = ms.ToArray();

                    // Record the exact output duration so the time-shift playlist declares the
                    // same length that the spliced bytes actually decode to.
                    int frameSize = tempEncoder.FrameSize;
                    // Derived from emitted frames, the same way live segments are measured. For
                    // example, 216 frames of 4096 bytes at 176400 B/s gives 5.016 s.
                    SilenceAssetSeconds = (frameSize > 0 && format.AverageBytesPerSecond > 0)
                        ? (frameCount * (double)frameSize) / format.AverageBytesPerSecond
                        : MediaSegmentDuration.TotalSeconds;
                }

                tempEncoder.Dispose();

                SilenceAssetData = result;
                SilenceAssetName = Name + "_silence" + ext;

                HLSPackager.Logger?.Info($"[HLSEncoder] - {Name} - Auto-generated silence asset {SilenceAssetName} ({result.Length} bytes, profile={Profile}, bitrate={Bitrate}, samplerate={format.SampleRate}, channels={format.Channels})");
            }
            catch (System.Exception ex)
            {
                HLSPackager.Logger?.Error($"[HLSEncoder] - {Name} - Failed to generate silence asset: {ex.Message}");
                SilenceAssetData = null;
                SilenceAssetName = null;
                SilenceAssetSeconds = 0;
            }
        }

        public void EncodeBytes(int ByteCount)
        {
            if (disposed)
                return;

            int bytesProduced = 0;
            byte[] outBuffer;
            int bytesConsumed = 0;
            int totalBytesConsumed = 0;

            while (ByteCount > 0)
            {
                try
                {
                    outBuffer = Encoder.EncodeFrame(ref bytesProduced, ref bytesConsumed, false);
                    ByteCount -= bytesConsumed;
                    totalBytesConsumed += bytesConsumed;
                    segmentInputBytes += bytesConsumed;

                    // Checked before the copy, so a call that neither consumes nor produces copies
                    // nothing.
                    if (bytesConsumed == 0 && bytesProduced == 0)
                        break;

                    if (bytesProduced > 0)
                        segmentFrameCount++;

                    Buffer.BlockCopy(outBuffer, 0, segmentBuffer, segmentBufferPosition, bytesProduced);
                    segmentBufferPosition += bytesProduced;
                }
                catch (Exception ex)
                {
                    Logger?.Error($"[HLSEncoder] - {Name} - Exception occurred during encoding {ex}");
                    break;
                }

                // The encoder returned no frame, so it needs more input. ByteCount may still be
                // positive; the remainder is left for the next call.
                if (bytesProduced == 0)
                    break; // encoder needs more input bytes
            }
        }

        public String GetPlaylist(String title)
        {
            // Version 4 only when the playlist carries #EXT-X-DATERANGE cue metadata; otherwise 3.
            int hlsVersion = CurrentSegments.Any(s => s.AdditionalManifestStrings.Any(m => m.StartsWith("#EXT-X-DATERANGE", StringComparison.Ordinal))) ? 4 : 3;
            String playlist = "#EXTM3U\r\n"
                + String.Format("#EXT-X-VERSION:{0}\r\n", hlsVersion)
                + String.Format("#EXT-X-MEDIA-SEQUENCE:{0}\r\n", (CurrentSegments.Count > 0 ? CurrentSegments.Peek() : null)?.SegmentIndex)
                + "#EXT-X-TARGETDURATION:" + ((int)MediaSegmentDuration.TotalSeconds+1).ToString() + "\r\n";

            // Live playlists (RFC 8216 EXT-X-DISCONTINUITY-SEQUENCE): the discontinuity sequence of the
            // first entry still listed, so discontinuities keep their numbering as older entries expire.
            HLSSegment firstLive = CurrentSegments.Count > 0 ? CurrentSegments.Peek() : null;
            // With an empty window the tag is left out entirely.
            if (firstLive != null)
            {
                playlist += String.Format("#EXT-X-DISCONTINUITY-SEQUENCE:{0}\r\n", firstLive.LiveDiscontinuitySequence);
            }

            foreach (HLSSegment segment in CurrentSegments)
            {
                String segmentData = segment.Discontinuity ? "#EXT-X-DISCONTINUITY\r\n" : "";
                // The literal Z is correct only because CreatedAtUtc is derived from
                // DateTime.UtcNow.
                segmentData += "#EXT-X-PROGRAM-DATE-TIME:" + segment.CreatedAtUtc.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture) + "\r\n";
                foreach (String s in segment.AdditionalManifestStrings)
                {
                    segmentData += s + "\r\n";
                }
                segmentData += GetSegmentName(segment) + "\r\n";

                playlist += segmentData;
            }
            return playlist;
        }

        /// <summary>
        /// Generates a UTC time-shifted playlist. The in-memory segment queues hold only the most
        /// recent segmentCount entries, so this reads this encoder's ArchiveIndex instead. Gaps in
        /// the archived audio are filled with this encoder's generated silence asset. offset is how
        /// far back from now the newest segment in the window falls; windowSize overrides the
        /// playlist length (0 = use SegmentCount).
        /// </summary>
        public string GetTimeShiftedPlaylist(TimeSpan offset, int windowSize, string silenceAssetName = null, string segmentBaseUrl = null)
        {
            int segments = windowSize > 0 ? windowSize : SegmentCount;

            return TimeShiftPlaylist.Build(
                ArchiveIndex, DateTime.UtcNow, offset, segments,
                MediaSegmentDuration.TotalSeconds, (int)MediaSegmentDuration.TotalSeconds + 1,
                SilenceAssetName, SilenceAssetSeconds, segmentBaseUrl,
                CurrentSegmentIndex + 1);
        }

        /// <summary>
        /// Continuity across the rolling window: a gap of N whole segment slots bumps the
        /// sequence shift by N, and the discontinuity sequence advances for the first segment
        /// after Init and for each gap.
        /// </summary>
        private void AssignTimeShiftSequence(HLSSegment segment, bool firstSinceInit)
        {
            segment.Discontinuity = firstSinceInit;

            SegmentMetadata prior = ArchiveIndex.Last;
            if (prior == null)
            {
                // Empty archive: start past the number of slots the retention window can hold.
                long startSequence = (long)Math.Ceiling(ArchiveRetention.TotalSeconds / MediaSegmentDuration.TotalSeconds) + 1;
                segment.SequenceShift = startSequence;
                segment.DiscontinuitySequence = startSequence;
                return;
            }

            // Measure the gap from the prior segment's end, so back-to-back segments yield no gap.
            int gapSlots = TimeShiftPlaylist.GapSlots((segment.WallClockUtc - prior.LookupEndUtc).TotalSeconds, MediaSegmentDuration.TotalSeconds);
            segment.GapSlotsBefore = gapSlots;
            segment.SequenceShift = prior.SequenceShift + gapSlots;
            // For example, a gap of 2 slots bumps the discontinuity sequence by 3. A first segment
            // after Init with no gap bumps it by 1. Otherwise it stays the same.
            long bump = gapSlots > 0 ? gapSlots + 1 : firstSinceInit ? 1 : 0;
            segment.DiscontinuitySequence = prior.DiscontinuitySequence + bump;
        }

        public String GetSegmentName(HLSSegment segment)
        {
            string suffix = Profile == CodecProfile.MP3 ? ".mp3" : Profile > CodecProfile.undefined ? ".aac" : "";
            // Nine-digit zero padding, so index 42 becomes Name + "000000042.aac". An undefined
            // profile gets no extension.
            return Name + segment.SegmentIndex.ToString("000000000") + suffix;
        }

        /// <summary>
        /// Attaches one #EXT-X-DATERANGE tag per splice request to the segment: a cancellation
        /// carries SCTE35-CMD, otherwise an OUT or IN command with an optional planned duration.
        /// </summary>
        private void AddSpliceAnnouncements(HLSSegment segment, IList<SCTE35.SpliceRequest> signals)
        {
            if (signals == null || signals.Count == 0)
                return;

            foreach (SCTE35.SpliceRequest signal in signals)
            {
                if (signal == null)
                    continue;

                try
                {
                    // ptsClockSec has already been advanced by this segment's length, so the
                    // section is built against the end of this segment, which is also the start of
                    // the next one.
                    string cmd = SCTE35.SpliceRequest.ToHex(signal.Build(ptsClockSec).Encode());

                    DateTime utc = signal.SpliceUtc.ToUniversalTime();
                    string start = utc.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", CultureInfo.InvariantCulture);

                    string tag = $"#EXT-X-DATERANGE:ID=\"{signal.EventId}\",START-DATE=\"{start}\"";
                    if (signal.Cancel)
                    {
                        tag += $",SCTE35-CMD={cmd},X-CLEANSTREAM-SPLICE-CANCEL=1";
                    }
                    else
                    {
                        if (signal.DurationSec > 0)
                            tag += $",PLANNED-DURATION={signal.DurationSec.ToString("F3", CultureInfo.InvariantCulture)}";
                        tag += (signal.OutOfNetwork ? ",SCTE35-OUT=" : ",SCTE35-IN=") + cmd;
                    }

                    segment.AdditionalManifestStrings.Add(tag);
                    HLSPackager.Logger?.Debug($"[HLSEncoder] - {Name} - Segment {segment.SegmentIndex} {(signal.Cancel ? "cancelled" : "announced")} splice {signal.EventId} for {start}");
                }
                catch (Exception ex)
                {
                    HLSPackager.Logger?.Error($"[HLSEncoder] - {Name} - failed to encode splice {signal.EventId}: {ex.Message}");
                }
            }
        }

        private void AddCueManifestStrings(HLSSegment segment, bool markSegments, double duration = -1, double elapsed = -1, SCTE35.SpliceRequest cueRequest = null)
        {
            if (markSegments)
            {
                string markString = "#EXT-X-CUE-OUT";
                // True only on the first marked segment of a break. The section is built once here
                // and reused by every CUE-CONT until CUE-IN clears it.
                if (!this.markingSegments)
                {
                    // Build the SCTE-35 section for the break so it can go out as #EXT-OATCLS-SCTE35
                    // alongside the CUE-OUT tag.
                    if (cueRequest != null)
                    {
                        try
                        {
                            // The break starts with this segment; ptsClockSec has already moved
                            // on to its end.
                            currentCueSection = cueRequest.Build(ptsClockSec - segment.SegmentLength);
                            HLSPackager.Logger?.Info($"[HLSEncoder] - {Name} - cue-out for splice event {cueRequest.EventId} starting at segment {segment.SegmentIndex}");
                        }
                        catch (Exception ex)
                        {
                            currentCueSection = null;
                            HLSPackager.Logger?.Error($"[HLSEncoder] - {Name} - failed to encode cue-out: {ex.Message}");
                        }
                    }

                    // The OATCLS line and Duration are written only when a positive duration is
                    // given. Otherwise the first tag is a bare CUE-OUT.
                    if (duration > 0)
                    {
                        markString = (currentCueSection != null
                            ? $"#EXT-OATCLS-SCTE35:{currentCueSection.EncodeToBase64()}\r\n" + markString
                            : markString);
                        markString += ": Duration=" + duration.ToString("F3", CultureInfo.InvariantCulture);
                    }
                }
                else
                {
                    markString += "-CONT";
                    // ElapsedTime, Duration and the section are added only when both values are
                    // supplied. -1 means absent.
                    if (duration > -1 && elapsed > -1)
                    {
                        markString += ": ElapsedTime=" + elapsed.ToString("F3", CultureInfo.InvariantCulture) + ",Duration=" + duration.ToString("F3", CultureInfo.InvariantCulture);
                        // Carry the cue section on continuation segments too.
                        if (currentCueSection != null)
                            markString += ",SCTE35=" + currentCueSection.EncodeToBase64();
                    }
                }
                segment.AdditionalManifestStrings.Add(markString);
            }
            else if (this.markingSegments)
            {
                segment.AdditionalManifestStrings.Add("#EXT-X-CUE-IN");
                currentCueSection = null;
            }

            // Per-segment diagnostic of all manifest tags attached to the segment.
            HLSPackager.Logger?.Debug($"[HLSEncoder] - {Name} - Segment {segment.SegmentIndex} manifest tags: {string.Join(" | ", segment.AdditionalManifestStrings)}");

            // Stored after the tags are written, so the next call decides between OUT, CONT and IN
            // from this segment's state.
            this.markingSegments = markSegments;
        }

        internal void Package(bool markSegments, string title, double duration = -1, double elapsed = -1, SCTE35.SpliceRequest cueRequest = null, IList<SCTE35.SpliceRequest> signals = null)
        {
			if (waveProvider == null)
			{
                HLSPackager.Logger?.Debug($"[HLSEncoder] - {Name} - Package function exited: waveProvider is null.");
                return;
            }
			if (disposed)
                return; //We ended. It's time.

            // A segment with no encoded payload or no completed codec frame is not produced;
            // its buffered input carries into the next segment.
            if (segmentBufferPosition == 0 || segmentFrameCount == 0)
            {
                HLSPackager.Logger?.Info($"[HLSEncoder] - {Name} - skipping empty segment at marking boundary " +
                    $"({segmentInputBytes} input bytes buffered, no codec frame completed); carried into next segment");
                return;
            }

            HLSSegment segment = new HLSSegment();
            // The segment gets its own copy, so the listed segments keep their audio while the
            // buffer is written again.
            segment.AudioPayload = new byte[segmentBufferPosition];
            Buffer.BlockCopy(this.segmentBuffer, 0, segment.AudioPayload, 0, segmentBufferPosition);
            segment.PayloadSize = segmentBufferPosition;
            segmentBufferPosition = 0;

            // Segment duration from the number of complete codec frames and the source rate;
            // falls back to consumed input bytes, then to payload size and bitrate.
            int avgBytesPerSec = this.waveProvider.WaveFormat.AverageBytesPerSecond;
            int encoderFrameSize = (Encoder != null) ? Encoder.FrameSize : -1;
            if (encoderFrameSize > 0 && avgBytesPerSec > 0)
            {
                // FrameSize is treated as PCM input bytes per frame. For example, 215 frames of
                // 4096 bytes at 176400 B/s gives 4.993 s. Only frames that produced output count,
                // so input held back inside the encoder does not lengthen the segment.
                segment.SegmentLength = (double)segmentFrameCount * encoderFrameSize / (double)avgBytesPerSec;
            }
            else if (avgBytesPerSec > 0)
            {
                segment.SegmentLength = (double)segmentInputBytes / (double)avgBytesPerSec;
            }
            else
            {
                // Reached only when the source reports no byte rate. This treats Bitrate as bits
                // per second; for example, 80000 bytes at 128000 gives 5.0 s.
                segment.SegmentLength = (double)(segment.PayloadSize * 8) / (double)bitrate;
            }

            // Declared wall-clock anchor: the media epoch is anchored once on UTC and then advances
            // by PTS, so successive segments are spaced by what they actually contain rather than
            // by thread scheduling.
            DateTime now = DateTime.UtcNow;
            bool firstSinceInit = !mediaEpochUtc.HasValue;
            if (firstSinceInit)
            {
                // End of the first segment = the current UTC reading by construction.
                mediaEpochUtc = now.AddSeconds(-(ptsClockSec + segment.SegmentLength));
            }

            segment.CreatedAtUtc = mediaEpochUtc.Value.AddSeconds(ptsClockSec);

            // Slew, never assign outright: follow the server clock, but absorb steps over time.
            double readingSec = (now - segment.CreatedAtUtc).TotalSeconds - segment.SegmentLength;
            if (firstSinceInit)
            {
                wallOffsetEmaSec = readingSec;
            }
            else
            {
                // Exponential slew. A 1 s clock step moves the offset by 0.02 s on the next
                // segment. After 50 segments about 64% of the step has been absorbed (1 -
                // 0.98^50), which is roughly 250 s at 5 s segments.
                wallOffsetEmaSec += WallOffsetSmoothing * (readingSec - wallOffsetEmaSec);
            }
            segment.WallClockUtc = segment.CreatedAtUtc.AddSeconds(wallOffsetEmaSec);
            AssignTimeShiftSequence(segment, firstSinceInit);

            // Running EXT-X-DISCONTINUITY-SEQUENCE: advances only on the first segment after Init,
            // by one while a live window exists, otherwise at least up to the archive's value.
            if (firstSinceInit)
            {
                // While a live window exists, the value only steps by one so the playlist's
                // numbering stays monotonic. With an empty window it also jumps up to the
                // archive's discontinuity sequence, and never goes down.
                liveDiscontinuitySequence = CurrentSegments.Count > 0
                    ? liveDiscontinuitySequence + 1
                    : Math.Max(liveDiscontinuitySequence + 1, segment.DiscontinuitySequence);
            }
            segment.LiveDiscontinuitySequence = liveDiscontinuitySequence;
            
            segment.AdditionalManifestStrings.Add("#EXTINF:" + segment.SegmentLength.ToString("F6", CultureInfo.InvariantCulture) + "," + title);
            segmentInputBytes = 0;
            segmentFrameCount = 0;

            // Each segment leads with an ID3 tag carrying its PTS in a private frame.
            segment.ID3Tag = new ID3v2Tag();
            // Runtime is read before it is advanced, so the tag carries the segment's start time.
            segment.ID3Tag.Frames.Add(new HLSPRIVID3Frame { TimeStamp = Runtime });

            // Rounded to whole ticks. Runtime is the ID3 PTS of the next segment, so per-segment
            // rounding accumulates in it, but not in ptsClockSec.
            Runtime += TimeSpan.FromTicks((long)Math.Round(segment.SegmentLength * TimeSpan.TicksPerSecond));
            // Wrap Runtime together with Start once it passes the largest encodable timestamp.
            if (Runtime > HLSPRIVID3Frame.MaxTimestamp)
            {
                Start += HLSPRIVID3Frame.MaxTimestamp;
                Runtime -= HLSPRIVID3Frame.MaxTimestamp;
            }

            // Advance the PTS clock by the segment's true encoded duration.
            ptsClockSec += segment.SegmentLength;
            // The declared wall clock in Unix milliseconds, written as decimal ASCII digits.
            long unixMs = (long)(segment.WallClockUtc - new DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc)).TotalMilliseconds;
            // Second private frame with the declared wall clock in Unix milliseconds, as ASCII digits.
            segment.ID3Tag.Frames.Add(new PRIVID3Frame
            {
                OwnerIdentifier = "com.gallerel.segmentUnixMs",
                PrivateData = System.Text.Encoding.ASCII.GetBytes(unixMs.ToString())
            });

            // Track peak encoded rate for the master playlist's BANDWIDTH declaration. The ID3
            // frames on the wire count as part of the variant's bitrate, so include them.
            if (segment.SegmentLength > 0)
            {
                // ID3 bytes count toward the rate. For example, 80000 payload bytes plus 100 tag
                // bytes over 5 s gives 128160 bps.
                int id3Bytes = segment.ID3Tag != null ? segment.ID3Tag.GetBytes().Length : 0;
                double bitsPerSecond = ((id3Bytes + segment.PayloadSize) * 8d) / segment.SegmentLength;
                if (bitsPerSecond > observedPeakBps)
                    observedPeakBps = bitsPerSecond;
                observedTotalBytes += id3Bytes + segment.PayloadSize;
                observedTotalSeconds += segment.SegmentLength;
            }

            // Pre-increment, so after a journal restore ending at index N the first new segment is
            // N+1 and published names are not reused.
            segment.SegmentIndex = ++CurrentSegmentIndex;
            HLSPackager.Logger?.Debug($"[HLSEncoder] - {Name} - Created segment {segment.SegmentIndex} Length {segment.SegmentLength} mediaClockDrift {readingSec:F3}s wallOffset {wallOffsetEmaSec:F3}s{(segment.Discontinuity ? $" discontinuity gapSlots {segment.GapSlotsBefore}" : "")}");

            // SCTE-35 advisories go on before the cue strings, so the tag log in
            // AddCueManifestStrings includes them.
            AddSpliceAnnouncements(segment, signals);
            AddCueManifestStrings(segment, markSegments, duration, elapsed, cueRequest);

            CurrentSegments.Enqueue(segment);

            SegmentChanged?.Invoke(this, new SegmentChangedEventArgs
            {
                ChangeType = ChangeType.Added,
                Segment = segment
            });

            // Register in segment archive for time-shifted playlist lookup
            var metadata = new SegmentMetadata(segment, GetSegmentName(segment));
            ArchiveIndex.Add(metadata);
            _segmentJournal?.Append(metadata);

            // At most one segment leaves per call, so after a SegmentCount increase the window
            // grows by one per segment until it is full.
            if (CurrentSegments.Count > SegmentCount)
            {
                // Move oldest segment to old queue and bound that as well, since CurrentSegments is
                // what the playlist is built from.
                segment = CurrentSegments.Dequeue();
                OldSegments.Enqueue(segment);

                if (OldSegments.Count > SegmentCount)
                {
                    OldSegments.Dequeue();
                }
            }
        }

        public void Dispose()
        {
            disposed = true;
            HLSPackager.Logger?.Info($"[HLSEncoder] - {Name} - Disposing");

            // Live and old segments are announced as expired before the archive entries.
            foreach (var segment in OldSegments.Union(CurrentSegments))
            {
                SegmentExpired?.Invoke(this, new SegmentChangedEventArgs
                {
                    ChangeType = ChangeType.Removed,
                    Segment = segment
                });
            }

            // Announce every archived segment as expired too, so subscribers can release
            // what they hold for it on shutdown.
            foreach (var archived in ArchiveIndex.GetAll())
            {
                SegmentExpired?.Invoke(this, new SegmentChangedEventArgs
                {
                    ChangeType = ChangeType.Removed,
                    Segment = new HLSSegment { SegmentIndex = archived.SegmentIndex }
                });
            }

            // Drop subscriptions before the index itself goes away.
            SegmentChanged = null;
            SegmentExpired = null;
            ArchiveIndex.Dispose();

            // Disposed last, after every event has been raised.
            Encoder.Dispose();
        }
    }
}
