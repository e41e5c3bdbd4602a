/*
 * Test rig that builds an HLSPackager writing to a temp folder and feeds it a sine tone, plus
 * helpers that read playlists back and probe segment files with ffprobe. The constructor calls
 * Create, which adds the encodings and the file output, then calls Init, Play and the outputs'
 * Init in that order. Feed writes each chunk into the shared buffer and then calls EncodeBytes
 * with the same byte count, so the packager consumes exactly what was just added. Dispose removes
 * the temp folder and the packager's archive folder under the application base directory.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using CleanStreamPrototypes;
using HLS;
using NAudio.Wave;
using Xunit;

namespace CleanStream.Tests.HLSTests
{
    /// <summary>
    /// Sets a packager up the way 006's EncoderUnit does (LoadPackageManager, AddEncoders,
    /// AddFileOutputs, Init on a 48 kHz 16-bit stereo buffer, Play, outputs' Init) and feeds it
    /// like AsioTimerUpdate: audio into the buffer, then EncodeBytes with the same byte count.
    /// </summary>
    internal sealed class HlsRig : IDisposable
    {
        /// <summary>
        /// Each rig gets its own folder, named with a fresh GUID, so tests running side by side
        /// never share files.
        /// </summary>
        public readonly string Dir = Path.Combine(Path.GetTempPath(), "cs-hls-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// 48 kHz, 16-bit stereo is 192,000 bytes a second. With DiscardOnBufferOverflow set, a
        /// full buffer drops data instead of throwing.
        /// </summary>
        public readonly BufferedWaveProvider Source = new BufferedWaveProvider(new WaveFormat(48000, 16, 2)) { DiscardOnBufferOverflow = true };
        public HLSPackager Packager;
        /// <summary>
        /// Counts sample frames across Feed calls, so the tone stays continuous from one call to
        /// the next.
        /// </summary>
        private long phase;

        public HlsRig(string name, bool persist, params (CodecProfile profile, int bitrate)[] encodings)
        {
            Packager = Create(name, persist, encodings);
        }

        public HLSPackager Create(string name, bool persist, params (CodecProfile profile, int bitrate)[] encodings)
        {
            // Create is public and shares Dir and Source, so a second packager built with it
            // writes to the same folder and reads the same buffer.
            var p = new HLSPackager(name) { ArchivePersistenceEnabled = persist };
            p.MediaSegmentDuration = TimeSpan.FromSeconds(1);
            p.MediaSegmentCount = 10;
            p.Enabled = true;
            p.Id = 1001;
            foreach (var e in encodings)
                p.AddEncoding(e.profile, e.bitrate);
            p.AddOutput(new HLSFileOutput(Dir) { Enabled = true, Name = "folder" });
            p.Init(Source);
            p.Play();
            // The outputs are initialised only after Play.
            p.Outputs.ToList().ForEach(o => o.Init());
            return p;
        }

        /// <summary>Feeds a 440 Hz tone in 100 ms steps, paced to the clock when realTime.</summary>
        public void Feed(double seconds, bool realTime)
        {
            // 192,000 bytes a second / 10 = 19,200 bytes, which is 100 ms of audio.
            int step = Source.WaveFormat.AverageBytesPerSecond / 10;
            var clock = Stopwatch.StartNew();
            // Feed(2.5, …) runs 25 steps, because the step count is seconds × 10 rounded.
            for (int i = 0; i < (int)Math.Round(seconds * 10); i++)
            {
                if (realTime)
                {
                    // The wait is measured against the start of the feed, not the last step, so
                    // delays in one step don't pile up. Step i ends no earlier than (i+1)×100 ms.
                    int wait = (i + 1) * 100 - (int)clock.ElapsedMilliseconds;
                    if (wait > 0) Thread.Sleep(wait);
                }
                byte[] buf = new byte[step];
                // Each frame is 4 bytes, two channels of 16 bits. Phase advances once per frame.
                for (int o = 0; o < step; o += 4, phase++)
                {
                    short s = (short)(8000 * Math.Sin(2 * Math.PI * 440 * phase / 48000.0));
                    // The same sample goes to both channels, low byte first as little-endian PCM
                    // requires.
                    buf[o] = buf[o + 2] = (byte)s;
                    buf[o + 1] = buf[o + 3] = (byte)(s >> 8);
                }
                Source.AddSamples(buf, 0, step);
                Packager.EncodeBytes(step);
            }
        }

        public HLSEncoder Encoder(CodecProfile profile) => Packager.Encoders.Single(e => e.Profile == profile);

        public string Read(string file) => File.ReadAllText(Path.Combine(Dir, file));

        public string Playlist(CodecProfile profile) => Read(Encoder(profile).Name + ".m3u8");

        /// <summary>
        /// Playlist lines are split on CRLF. Lines starting with '#' are tags, so what remains are
        /// the segment URIs.
        /// </summary>
        public static string[] Uris(string playlist) =>
            playlist.Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries).Where(l => !l.StartsWith("#")).ToArray();

        public void Dispose()
        {
            Packager?.Dispose();
            try { Directory.Delete(Dir, true); } catch { }
            // This uses Packager.Name, so a null Packager makes this line throw, and the empty
            // catch swallows that.
            try { Directory.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "hlsarchive", Packager.Name), true); } catch { }
        }

        /// <summary>Runs ffprobe, decoding every frame: "codec,frames".</summary>
        public static string Probe(string file)
        {
            // ffprobe decodes every frame of the first audio stream and prints one CSV line
            // holding the codec name and the number of frames read.
            var psi = new ProcessStartInfo("ffprobe", "-v error -count_frames -select_streams a:0 -show_entries stream=codec_name,nb_read_frames -of csv=p=0 \"" + file + "\"")
            {
                RedirectStandardOutput = true, RedirectStandardError = true, UseShellExecute = false
            };
            using (var proc = Process.Start(psi))
            {
                string output = proc.StandardOutput.ReadToEnd();
                string err = proc.StandardError.ReadToEnd();
                // Gives ffprobe 20 s. Any output on stderr fails the test, even with exit code 0.
                Assert.True(proc.WaitForExit(20000), "ffprobe timed out");
                Assert.True(proc.ExitCode == 0 && err.Trim().Length == 0, "ffprobe: " + err);
                return output.Trim();
            }
        }
    }
}
