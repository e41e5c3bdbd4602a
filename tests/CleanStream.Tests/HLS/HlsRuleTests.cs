/*
 * Builds SCTE 35 splice sections and reads them back through Scte35Reader, checking the header
 * fields, the pts_time and break_duration in 90 kHz ticks, the 33-bit wrap and the cancel form. A
 * second test lets a self-timed HLSPackager cut segments with no caller feeding it, then checks
 * that Stop halts the segment count. A third test checks that a SegmentArchiveIndex lookup still
 * finds the right segment when a later entry has no wall-clock time.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using CleanStreamPrototypes;
using HLS;
using HLS.SCTE35;
using NAudio.Wave;
using Xunit;

namespace CleanStream.Tests.HLSTests
{
    public class HlsRuleTests
    {
        // The three forms a splice request takes: timed (playlists), immediate (marker journal)
        // and cancel (withdrawn announcements).
        [Fact]
        public void SpliceRequestEncodesTimedImmediateAndCancelForms()
        {
            // OffsetSec is added to the time given to Build, and DurationSec becomes the break
            // duration. These tests use 2 and 30.
            var request = new SpliceRequest { EventId = 77, DurationSec = 30, OffsetSec = 2, AvailNum = 3, UniqueProgramId = 9 };

            var timed = Scte35Reader.FromHex(SpliceRequest.ToHex(request.Build(100).Encode()));
            Assert.True(timed.CrcOk);
            // section_length counts the bytes after its own 12-bit field. The 8-bit table_id and
            // the 4 flag bits plus 12 length bits make 3 header bytes, so it is the total length
            // less 3.
            Assert.Equal(timed.TotalLength - 3, timed.SectionLength);
            Assert.Equal(0xFFF, timed.Tier);
            Assert.Equal(3, timed.SapType);
            Assert.Equal(77u, timed.EventId);
            Assert.True(timed.TimeSpecified && !timed.Immediate);
            // Build(100) plus OffsetSec 2 gives 102 s, and 102 × 90000 = 9,180,000 ticks.
            Assert.Equal(102UL * 90000, timed.PtsTime);
            // DurationSec 30 × 90000 ticks per second = 2,700,000.
            Assert.Equal(2700000UL, timed.BreakDuration);
            Assert.Equal(9, timed.UniqueProgramId);

            var immediate = Scte35Reader.FromBase64(request.BuildTimeless().EncodeToBase64());
            Assert.True(immediate.CrcOk && immediate.Immediate && !immediate.TimeSpecified);
            Assert.Equal(2700000UL, immediate.BreakDuration);
            // Building the timeless form leaves the request's own OffsetSec as it was.
            Assert.Equal(2, request.OffsetSec);

            var cancel = Scte35Reader.FromHex(SpliceRequest.ToHex(request.ToCancel().Build(100).Encode()));
            Assert.True(cancel.CrcOk && cancel.Cancel);
            Assert.Equal(77u, cancel.EventId);
            // A cancelled splice_insert holds only splice_event_id (4 bytes) and the cancel flag
            // byte, so the command is 5 bytes.
            Assert.Equal(5, cancel.CommandLength);

            // pts_time is 33 bits: one second past 2^33 ticks wraps to 90000.
            var wrapped = Scte35Reader.FromHex(SpliceRequest.ToHex(new SpliceRequest { EventId = 1 }.Build(8589934592 / 90000.0 + 1).Encode()));
            Assert.Equal(90000UL, wrapped.PtsTime);
        }

        // HLS.vb's packager is self timed: its QueueTimer pulls 100 ms a tick, until Stop.
        [Fact]
        public void SelfTimedPackagerIsDrivenByItsTimerUntilStopped()
        {
            string dir = Path.Combine(Path.GetTempPath(), "cs-hls-" + Guid.NewGuid().ToString("N"));
            // InternallyTriggered makes the packager pull audio by itself, so the test never calls
            // EncodeBytes. Turning persistence off keeps it from writing an archive.
            var packager = new HLSPackager("timed_" + Guid.NewGuid().ToString("N").Substring(0, 8)) { ArchivePersistenceEnabled = false, InternallyTriggered = true };
            try
            {
                packager.MediaSegmentDuration = TimeSpan.FromSeconds(1);
                packager.AddEncoding(CodecProfile.MP3, 128000);
                packager.AddOutput(new HLSFileOutput(dir) { Name = "folder" });
                packager.Init(new BufferedWaveProvider(new WaveFormat(48000, 16, 2)));
                packager.Play();
                HLSEncoder encoder = packager.Encoders[0];
                var clock = System.Diagnostics.Stopwatch.StartNew();
                // The loop waits up to 10 s for at least two 1 s segments, checking every 50 ms.
                while (encoder.CurrentSegmentIndex < 2 && clock.ElapsedMilliseconds < 10000)
                    Thread.Sleep(50);
                packager.Stop();

                int made = encoder.CurrentSegmentIndex;
                // A third segment may be cut between the loop's last check and Stop, so 3 is
                // allowed too.
                Assert.InRange(made, 2, 3);
                // The playlist on disk must list exactly as many URIs as segments were made.
                Assert.Equal(made, HlsRig.Uris(File.ReadAllText(Path.Combine(dir, encoder.Name + ".m3u8"))).Length);
                // 1.2 s is longer than one segment. If the timer still ran after Stop, the index
                // would have moved.
                Thread.Sleep(1200);
                Assert.Equal(made, encoder.CurrentSegmentIndex);
            }
            finally
            {
                packager.Dispose();
                try { Directory.Delete(dir, true); } catch { }
            }
        }

        // An entry without a wall-clock time, created before the previous entry's wall-clock
        // time, keeps the archive in time order, so a lookup still finds the segment.
        [Fact]
        public void ArchiveStaysInTimeOrderForAnEntryWithoutWallClock()
        {
            DateTime now = DateTime.UtcNow;
            var index = new SegmentArchiveIndex();
            // Segment 1 spans now to now+5 s by wall clock. Segment 2 has only a creation time,
            // now−5 s, which falls before segment 1's wall clock.
            index.Add(new SegmentMetadata { SegmentIndex = 1, SegmentLength = 5, CreatedAtUtc = now.AddSeconds(-10), WallClockUtc = now });
            index.Add(new SegmentMetadata { SegmentIndex = 2, SegmentLength = 5, CreatedAtUtc = now.AddSeconds(-5) });
            // A lookup at now+2 s falls inside segment 1. With both extra counts at 0, Single
            // requires exactly one entry back.
            Assert.Equal(1, index.GetWindowAt(now.AddSeconds(2), 0, 0, out _).Single().SegmentIndex);
        }
    }
}
