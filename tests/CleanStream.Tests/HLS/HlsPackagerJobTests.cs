/*
 * Drives the HLS packager through HlsRig, which builds a packager from a name, a journal flag and
 * (profile, bitrate) encodings, feeds it seconds of audio with or without real-time pacing, and
 * reads playlists and segments back from its folder. Each test gets a name with a random suffix,
 * so folders and journals never mix across tests or runs. Together they cover packaging and
 * archive expiry, SCTE-35 cue and splice markers, titles, time-shifted manifests and their
 * schedules, restart from journals, concurrent changes, culture-independent dates and an S3
 * output.
 */
using System;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading;
using CleanStreamPrototypes;
using HLS;
using Xunit;

namespace CleanStream.Tests.HLSTests
{
    public class HlsPackagerJobTests
    {
        /// <summary>
        /// The first eight hex digits of a dash-free Guid, giving names such as "job1_3f2a9c1b".
        /// </summary>
        private static string Unique(string job) => job + "_" + Guid.NewGuid().ToString("N").Substring(0, 8);

        // Job 1: AAC and MP3 segments, variant and master playlists, expired segments deleted.
        [Fact]
        public void PackagesAacAndMp3IntoAFolderAndDeletesExpiredSegments()
        {
            using (var rig = new HlsRig(Unique("job1"), false, (CodecProfile.LC, 128000), (CodecProfile.MP3, 128000)))
            {
                // With 2 s of retention and 5 s fed in real time, the earliest segments age out
                // before the checks run.
                rig.Packager.ArchiveRetention = TimeSpan.FromSeconds(2);
                rig.Feed(5, realTime: true);

                string master = rig.Read(rig.Packager.Name + ".m3u8");
                // Each encoding is paired with the codec name the probe must report for its newest
                // segment.
                foreach (var (profile, codec) in new[] { (CodecProfile.LC, "aac"), (CodecProfile.MP3, "mp3") })
                {
                    HLSEncoder encoder = rig.Encoder(profile);
                    Assert.Contains(encoder.Name + ".m3u8", master);
                    string[] uris = HlsRig.Uris(rig.Playlist(profile));
                    // In these tests the playlist grows by about one segment per second of audio,
                    // so 5 s should list at least four.
                    Assert.True(uris.Length >= 4, rig.Playlist(profile));
                    string newest = Path.Combine(rig.Dir, uris.Last());
                    // As used here, the probe result is "codec,frames": the codec name, then the
                    // frame count.
                    string[] probe = HlsRig.Probe(newest).Split(',');
                    Assert.Equal(codec, probe[0]);
                    Assert.True(int.Parse(probe[1]) > 10, "frames: " + probe[1]);
                    // The first segment has left the 2 s archive window, so its file is gone.
                    Assert.False(File.Exists(Path.Combine(rig.Dir, uris[0])), uris[0] + " still there");
                }
            }
        }

        // Job 2: CUE marks a break with OATCLS, CUE-OUT, -CONT and -IN, whose SCTE-35 reads back to
        // the break that was set.
        [Fact]
        public void CueMarksABreakWithScte35()
        {
            using (var rig = new HlsRig(Unique("job2cue"), false, (CodecProfile.LC, 64000)))
            {
                rig.Feed(1, realTime: false);
                // The value is the break length in milliseconds. It comes back as Duration=3.000
                // and as BreakDuration 270000, which is 3 s of 90 kHz ticks.
                rig.Packager.SetMetadata("CUE", "3000");
                rig.Feed(5, realTime: false);

                string playlist = rig.Playlist(CodecProfile.LC);
                // The capture is the base64 cue. The regex requires the OATCLS line to sit
                // directly above CUE-OUT, with CRLF line endings.
                Match oatcls = Regex.Match(playlist, "#EXT-OATCLS-SCTE35:(\\S+)\r\n#EXT-X-CUE-OUT: Duration=3.000");
                Assert.True(oatcls.Success, playlist);
                // The first CONT line must carry the same SCTE-35 payload as the OATCLS line.
                Assert.Contains("#EXT-X-CUE-OUT-CONT: ElapsedTime=1.000,Duration=3.000,SCTE35=" + oatcls.Groups[1].Value, playlist);
                Assert.Contains("#EXT-X-CUE-OUT-CONT: ElapsedTime=2.000", playlist);
                Assert.Contains("#EXT-X-CUE-IN", playlist);
                // Table id 0xFC marks an SCTE-35 section and command type 5 is splice_insert. This
                // packager's first cue carries event id 1.
                var cue = Scte35Reader.FromBase64(oatcls.Groups[1].Value);
                Assert.True(cue.CrcOk);
                Assert.Equal(0xFC, cue.TableId);
                Assert.Equal(5, cue.CommandType);
                Assert.Equal(1u, cue.EventId);
                Assert.True(cue.OutOfNetwork && cue.ProgramSplice && cue.DurationFlag && cue.TimeSpecified && cue.AutoReturn);
                Assert.Equal(270000UL, cue.BreakDuration);
                Assert.Equal(1, cue.AvailNum);
                // The splice time is the PTS at which the break's first segment starts: the
                // length of the segments before it (its own #EXTINF stands above the cue).
                double[] lengths = Regex.Matches(playlist.Substring(0, oatcls.Index), "#EXTINF:([0-9.]+),")
                    .Cast<Match>().Select(m => double.Parse(m.Groups[1].Value, System.Globalization.CultureInfo.InvariantCulture)).ToArray();
                // The last length belongs to the break's own segment, so it is dropped. With
                // lengths 1.0, 1.0, 1.0 the earlier segments sum to 2.0, and PtsTime must then be
                // 180000 ticks.
                double before = lengths.Sum() - lengths.Last();
                // ±0.001 s is ±90 ticks of the 90 kHz clock.
                Assert.InRange(cue.PtsTime / 90000.0 - before, -0.001, 0.001);
            }
        }

        // Job 2: SPLICE announces a booking with a DATERANGE whose SCTE-35 reads back to the
        // booking (its splice time is the booked time), then airs it as a break.
        [Fact]
        public void SpliceAnnouncesAndAirsABooking()
        {
            using (var rig = new HlsRig(Unique("job2splice"), false, (CodecProfile.LC, 64000)))
            {
                // DURATION=2000 ms gives PLANNED-DURATION=2.000 and BreakDuration 180000 (2 ×
                // 90000). ID, AVAIL and PROGRAM come back as EventId, AvailNum and
                // UniqueProgramId.
                rig.Packager.SetMetadata("SPLICE", "ACTION=OUT;ID=44012;IN=3000;DURATION=2000;ANNOUNCE=3000;AVAIL=7;PROGRAM=300");
                // Real-time pacing lets the wall clock pass the booked time, so the break airs
                // within the feed.
                rig.Feed(4.5, realTime: true);

                string playlist = rig.Playlist(CodecProfile.LC);
                // Here the cue is hex with a 0x prefix, so it is read with FromHex, not
                // FromBase64.
                Match range = Regex.Match(playlist, "#EXT-X-DATERANGE:ID=\"44012\",START-DATE=\"([^\"]+)\",PLANNED-DURATION=2.000,SCTE35-OUT=(0x[0-9A-F]+)");
                Assert.True(range.Success, playlist);
                var announce = Scte35Reader.FromHex(range.Groups[2].Value);
                Assert.True(announce.CrcOk);
                Assert.Equal(44012u, announce.EventId);
                // The announcement carries an explicit splice time and is not an immediate splice.
                Assert.True(announce.OutOfNetwork && announce.TimeSpecified && !announce.Immediate);
                Assert.Equal(180000UL, announce.BreakDuration);
                Assert.Equal(7, announce.AvailNum);
                Assert.Equal(300, announce.UniqueProgramId);
                // PTS 0 is the start of the first segment, so its PROGRAM-DATE-TIME plus the
                // splice time is the booked time.
                DateTime first = DateTime.Parse(Regex.Match(playlist, "#EXT-X-PROGRAM-DATE-TIME:(\\S+)").Groups[1].Value, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AdjustToUniversal);
                DateTime booked = DateTime.Parse(range.Groups[1].Value, System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AdjustToUniversal);
                // The splice PTS counted from the first PROGRAM-DATE-TIME must land within half a
                // second of START-DATE.
                Assert.InRange((first.AddSeconds(announce.PtsTime / 90000.0) - booked).TotalSeconds, -0.5, 0.5);
                Assert.Contains("#EXT-X-CUE-OUT: Duration=2.000", playlist);
                // The aired break is recorded in MarkerHistory under the booking's ID.
                Assert.Contains(rig.Packager.MarkerHistory, m => m.Type == "CUE-OUT" && m.EventId == 44012);
            }
        }

        // Job 3: TITLE reaches #EXTINF from the next segment on.
        [Fact]
        public void TitleReachesExtinf()
        {
            using (var rig = new HlsRig(Unique("job3"), false, (CodecProfile.MP3, 128000)))
            {
                rig.Feed(2, realTime: false);
                // The title is set after 2 s, so segments already begun keep an empty title.
                rig.Packager.SetMetadata("TITLE", "Artist - Song");
                rig.Feed(2, realTime: false);

                string[] extinf = rig.Playlist(CodecProfile.MP3).Split(new[] { "\r\n" }, StringSplitOptions.None)
                    .Where(l => l.StartsWith("#EXTINF:")).ToArray();
                // The first #EXTINF has nothing after its comma, and the last one carries the
                // title.
                Assert.EndsWith(",", extinf.First());
                Assert.EndsWith(",Artist - Song", extinf.Last());
                Assert.Equal("Artist - Song", rig.Packager.GetMetadata("TITLE"));
            }
        }

        // Job 4: the delayed playlist comes from the archive; a schedule switches the offset at
        // its time.
        [Fact]
        public void TimeShiftedManifestIsWrittenAndItsScheduleSwitchesTheOffset()
        {
            using (var rig = new HlsRig(Unique("job4"), false, (CodecProfile.LC, 64000)))
            {
                // Adds a manifest named "delay" that runs 3 s behind live.
                rig.Packager.AddTimeShiftedManifest("delay", TimeSpan.FromSeconds(3), 2);
                // Six seconds in real time fill the archive beyond the 3 s delay, so the delayed
                // playlist has segments to list.
                rig.Feed(6, realTime: true);

                HLSEncoder encoder = rig.Encoder(CodecProfile.LC);
                // The packager's "_delay" master playlist must list the encoder's delayed variant.
                Assert.Contains(encoder.Name + "_delay.m3u8", rig.Read(rig.Packager.Name + "_delay.m3u8"));
                string delayed = rig.Read(encoder.Name + "_delay.m3u8");
                Assert.Contains("#EXT-X-START:TIME-OFFSET=", delayed);
                string first = HlsRig.Uris(delayed).First();
                string newest = HlsRig.Uris(rig.Playlist(CodecProfile.LC)).Last();
                // The index is the nine digits before ".aac", so a name ending "000000012.aac"
                // gives 12.
                int Index(string uri) => int.Parse(Regex.Match(uri, "(\\d{9})\\.aac").Groups[1].Value);
                // About three segments behind live.
                Assert.InRange(Index(newest) - Index(first), 2, 4);
                Assert.True(File.Exists(Path.Combine(rig.Dir, first)));

                TimeShiftedManifestConfig config = rig.Packager.TimeShiftedManifests.Single();
                config.Schedules = new System.Collections.Generic.List<ManifestOffsetSchedule> {
                    // Second Sunday of March 02:00 -> 1 h; first Sunday of November 02:00 -> 0.
                    new ManifestOffsetSchedule { Month = 3, Week = 2, DayOfWeek = 0, Hour = 2, Minute = 0, OffsetSeconds = 3600 },
                    new ManifestOffsetSchedule { Month = 11, Week = 1, DayOfWeek = 0, Hour = 2, Minute = 0, OffsetSeconds = 0 },
                };
                string detail;
                // November 1st 2026 is a Sunday.
                Assert.True(ManifestOffsetSchedule.ApplyMostRecent(config, new DateTime(2026, 11, 1, 1, 59, 0, DateTimeKind.Utc), TimeZoneInfo.Utc, out detail));
                Assert.Equal(TimeSpan.FromHours(1), config.Offset);
                // Thirty seconds later the March schedule is still the most recent and has already
                // been applied, so the call reports no change.
                Assert.False(ManifestOffsetSchedule.ApplyMostRecent(config, new DateTime(2026, 11, 1, 1, 59, 30, DateTimeKind.Utc), TimeZoneInfo.Utc, out detail));
                // At 02:00 the November schedule comes due and sets the offset back to zero.
                Assert.True(ManifestOffsetSchedule.ApplyMostRecent(config, new DateTime(2026, 11, 1, 2, 0, 0, DateTimeKind.Utc), TimeZoneInfo.Utc, out detail));
                Assert.Equal(TimeSpan.Zero, config.Offset);
                // The applied schedule is recorded as its local time stamp and offset in seconds,
                // joined by "|".
                Assert.Equal("20261101T0200|0", config.LastAppliedSchedule);
            }
        }

        // Job 5: a packager started again under the same name gets its archive and markers back.
        [Fact]
        public void JournalsRestoreTheArchiveOnRestart()
        {
            string name = Unique("job5");
            // The journal flag is on, so the archive and markers are written out and can be
            // restored.
            using (var rig = new HlsRig(name, true, (CodecProfile.LC, 64000)))
            {
                rig.Feed(2, realTime: false);
                rig.Packager.SetMetadata("CUE", "2000");
                rig.Feed(3, realTime: false);
                HLSEncoder before = rig.Encoder(CodecProfile.LC);
                // The names and index are taken before disposal, so they can be compared with what
                // the new packager restores.
                var archived = before.ArchiveIndex.GetAll().Select(s => s.SegmentName).ToList();
                int lastIndex = before.CurrentSegmentIndex;
                Assert.True(archived.Count >= 4);
                // Only the packager is disposed. The rig keeps its folder and name for the second
                // packager.
                rig.Packager.Dispose();

                // A packager with the same name and journal flag must come back with the same
                // archive, index and markers.
                rig.Packager = rig.Create(name, true, (CodecProfile.LC, 64000));
                HLSEncoder after = rig.Encoder(CodecProfile.LC);
                Assert.Equal(archived, after.ArchiveIndex.GetAll().Select(s => s.SegmentName).ToList());
                Assert.Equal(lastIndex, after.CurrentSegmentIndex);
                Assert.Contains(rig.Packager.MarkerHistory, m => m.Type == "CUE-OUT" && m.DurationSec == 2 && m.Scte35Base64 != null);
                Assert.Contains(rig.Packager.MarkerHistory, m => m.Type == "CUE-IN");
                // The folder still holds the restored segments.
                Assert.True(File.Exists(Path.Combine(rig.Dir, archived.Last())));

                // 1.2 s is enough for one more segment, whose index must follow directly on the
                // restored lastIndex.
                rig.Feed(1.2, realTime: false);
                // Numbering goes on from the restored archive.
                Assert.Equal(lastIndex + 1, after.ArchiveIndex.Last.SegmentIndex);
            }
        }

        // Listed segments keep their own audio, also after the encoders restart with output
        // still buffered.
        [Fact]
        public void ListedSegmentsKeepTheirAudioAcrossARestart()
        {
            using (var rig = new HlsRig(Unique("payload"), false, (CodecProfile.LC, 64000)))
            {
                rig.Feed(0.5, realTime: false);
                // Initialising again after 0.5 s restarts the encoders partway through a segment,
                // with output still buffered.
                rig.Packager.Init(rig.Source);
                rig.Feed(3.5, realTime: false);
                HLSEncoder encoder = rig.Encoder(CodecProfile.LC);
                // 0.5 + 3.5 = 4 s of audio, so exactly four segments are listed.
                Assert.Equal(4, encoder.CurrentSegments.Count);
                foreach (HLSSegment segment in encoder.CurrentSegments)
                {
                    // Each listed segment's audio must begin with a 0xFF byte, and its file must
                    // hold exactly what GetBytes returns.
                    Assert.Equal(0xFF, segment.AudioPayload[0]);
                    Assert.Equal(File.ReadAllBytes(Path.Combine(rig.Dir, encoder.GetSegmentName(segment))), segment.GetBytes());
                }
            }
        }

        // Packager control: a rename while playing goes on playing; CUE=FALSE ends a timed break
        // at once, with its CUE-IN.
        [Fact]
        public void RenameKeepsPlayingAndCueFalseEndsABreak()
        {
            using (var rig = new HlsRig(Unique("control"), false, (CodecProfile.LC, 64000)))
            {
                // The rename happens before any audio is fed, and the packager must stay enabled.
                rig.Packager.Rename(rig.Packager.Name + "_b");
                Assert.True(rig.Packager.Enabled);
                // A 30 s break cannot end on its own within the 1.2 s fed, so the CUE-IN can only
                // come from CUE=FALSE.
                rig.Packager.SetMetadata("CUE", "30000");
                rig.Feed(1.2, realTime: false);
                // No audio is fed after FALSE, so the CUE-IN must be recorded by SetMetadata
                // itself.
                rig.Packager.SetMetadata("CUE", "FALSE");
                Assert.Contains(rig.Packager.MarkerHistory, m => m.Type == "CUE-IN");
            }
        }

        // Encoders and delayed manifests come and go while the audio thread packages.
        [Fact]
        public void EncodersAndManifestsChangeWhileEncoding()
        {
            using (var rig = new HlsRig(Unique("busy"), false, (CodecProfile.LC, 64000)))
            {
                Exception fault = null;
                // An exception on this thread would never reach xUnit, so it is caught here and
                // checked after the loop.
                var feeder = new Thread(() => { try { rig.Feed(20, realTime: false); } catch (Exception e) { fault = e; } });
                feeder.Start();
                // Encodings and delayed manifests are added and removed as often as possible while
                // the feeder runs.
                while (feeder.IsAlive)
                {
                    int id = rig.Packager.AddEncoding(CodecProfile.MP3, 128000);
                    rig.Packager.AddTimeShiftedManifest("d", TimeSpan.FromSeconds(3), 2);
                    rig.Packager.RemoveTimeShiftedManifest("d");
                    rig.Packager.DeleteEncoding(id);
                }
                Assert.Null(fault);
            }
        }

        // A delay longer than the archive reaches publishes nothing yet; packaging goes on.
        [Fact]
        public void DelayBeyondTheArchiveLeavesItsManifestUnwritten()
        {
            using (var rig = new HlsRig(Unique("late"), false, (CodecProfile.LC, 64000)))
            {
                rig.Packager.ArchiveRetention = TimeSpan.FromSeconds(2);
                // The 30 s delay can never fit in 2 s of retention, so no delayed playlist is
                // written.
                rig.Packager.AddTimeShiftedManifest("late", TimeSpan.FromSeconds(30), 3);
                rig.Feed(2.2, realTime: false);
                HLSEncoder encoder = rig.Encoder(CodecProfile.LC);
                // After 2.2 s the segment index still reached 2, so packaging went on regardless.
                Assert.Equal(2, encoder.CurrentSegmentIndex);
                Assert.False(File.Exists(Path.Combine(rig.Dir, encoder.Name + "_late.m3u8")));
            }
        }

        // Under a culture with another calendar, journal names and playlists keep Gregorian dates.
        [Fact]
        public void DatesStayGregorianUnderAThaiCulture()
        {
            CultureInfo culture = CultureInfo.CurrentCulture;
            // The Thai culture defaults to the Buddhist calendar, whose year runs 543 ahead of the
            // Gregorian. Any date formatted with the current culture would show that.
            CultureInfo.CurrentCulture = new CultureInfo("th-TH");
            string name = Unique("thai");
            try
            {
                using (var rig = new HlsRig(name, true, (CodecProfile.LC, 64000)))
                {
                    rig.Feed(1.2, realTime: false);
                    DateTime now = DateTime.UtcNow;
                    string dir = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "hlsarchive", name);
                    // The journal goes under hlsarchive/<name> beside the test binary, with the
                    // Gregorian UTC day in its file name.
                    Assert.Single(Directory.GetFiles(dir, "segments-*-" + now.ToString("yyyyMMdd", CultureInfo.InvariantCulture) + ".ndjson"));
                    Assert.Contains("#EXT-X-PROGRAM-DATE-TIME:" + now.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture), rig.Playlist(CodecProfile.LC));
                }
            }
            finally
            {
                // The culture is restored even on failure, so later code on this thread does not
                // inherit th-TH.
                CultureInfo.CurrentCulture = culture;
            }
        }
    

        // Job: an S3 output (a local moto server, through the SDK's AWS_ENDPOINT_URL_S3) stores the
        // playlist and segments; one enabled after segments came also stores its silence filler.
        [Fact]
        public void S3OutputEnabledLateStoresSegmentsAndSilence()
        {
            // Binding to port 0 makes the system pick a free port. The listener is then stopped so
            // the server can take that port.
            var listener = new System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0);
            listener.Start();
            string endpoint = "http://127.0.0.1:" + ((System.Net.IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            // The MOTO_SERVER environment variable can point to the server executable; otherwise
            // moto_server is looked up on the path.
            var moto = System.Diagnostics.Process.Start(new System.Diagnostics.ProcessStartInfo(
                Environment.GetEnvironmentVariable("MOTO_SERVER") ?? "moto_server", "-H 127.0.0.1 -p " + endpoint.Split(':')[2]) { UseShellExecute = false, RedirectStandardError = true, RedirectStandardOutput = true });
            // Reading the redirected output continuously keeps the child process from blocking on
            // full pipes.
            moto.BeginErrorReadLine();
            moto.BeginOutputReadLine();
            // The variable is cleared again in the finally block, so later code does not inherit
            // the local endpoint.
            Environment.SetEnvironmentVariable("AWS_ENDPOINT_URL_S3", endpoint);
            try
            {
                var client = new Amazon.S3.AmazonS3Client("key", "secret", new Amazon.S3.AmazonS3Config { ServiceURL = endpoint, ForcePathStyle = true });
                string bucket = Unique("job").ToLowerInvariant().Replace("_", "-");
                var clock = System.Diagnostics.Stopwatch.StartNew();
                // PutBucket is retried every 500 ms while the server starts. After 30 s the filter
                // no longer matches, and the exception propagates.
                while (true)
                {
                    try { client.PutBucket(bucket); break; }
                    catch (Exception) when (clock.ElapsedMilliseconds < 30000) { Thread.Sleep(500); }
                }
                using (var rig = new HlsRig(Unique("s3"), false, (CodecProfile.MP3, 128000)))
                {
                    // The output starts disabled, so the segments from the first 2.5 s are not
                    // uploaded.
                    var s3 = new HLSS3Output { RegionEndpoint = "us-east-1", Enabled = false, Name = "s3", BucketName = bucket, S3Directory = "live", S3AccessKey = "key", S3SecretKey = "secret" };
                    s3.Init();
                    rig.Packager.AddOutput(s3);
                    rig.Feed(2.5, realTime: false);
                    s3.Enabled = true;
                    rig.Feed(2.5, realTime: false);
                    // Flush waits up to 20 s for queued uploads to finish and returns false if
                    // they do not.
                    Assert.True(s3.Flush(TimeSpan.FromSeconds(20)));
                    var keys = client.ListObjects(bucket).S3Objects.Select(o => o.Key).ToList();
                    Assert.Contains("live/" + rig.Encoder(CodecProfile.MP3).Name + ".m3u8", keys);
                    // The silence filler must be stored even though the output was enabled only
                    // after segments existed.
                    Assert.Contains("live/" + rig.Encoder(CodecProfile.MP3).SilenceAssetName, keys);
                    // The 2.5 s fed after enabling should upload at least three MP3 segments. The
                    // key list is shown if the check fails.
                    Assert.True(keys.Count(k => k.EndsWith(".mp3")) >= 3, string.Join(",", keys));
                }
            }
            finally
            {
                Environment.SetEnvironmentVariable("AWS_ENDPOINT_URL_S3", null);
                // The server process is killed even if the test fails.
                moto.Kill();
            }
        }
    }
}
