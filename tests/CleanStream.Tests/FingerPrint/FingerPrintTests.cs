/*
 * Exercises the fingerprinting sample provider end to end. Wav writes seeded synthetic audio to
 * temporary files, GetFingerPrint turns a file into a fingerprint under a Guid, and Play pulls
 * files through the provider in tenth-second blocks, as an audio output would. Matches collects
 * FingerPrintMatched events and releases a semaphore per event, so a test can await the first
 * report, then pause briefly to check that no further report follows. Every temporary file is
 * recorded in a list and deleted when xUnit disposes the class.
 */
using FingerPrintIdentifier;
using NAudio.Wave;
using NAudio.Wave.SampleProviders;
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using Xunit;

namespace CleanStream.Tests.FingerPrint
{
    public class FingerPrintTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so this list and Dispose cover only that
        /// test's files.
        /// </summary>
        private readonly List<string> files = new List<string>();

        public void Dispose() => files.ForEach(File.Delete);

        /// <summary>Writes 4 s of seeded noise under a level that changes every 0.1 s, over a chirp.</summary>
        private string Wav(int seed, int rate, int channels)
        {
            // The Guid keeps files of equal seed, rate and channels from colliding when tests run
            // in parallel.
            var path = Path.Combine(Path.GetTempPath(), $"fp-{seed}-{rate}-{channels}-{Guid.NewGuid()}.wav");
            files.Add(path);
            var rnd = new Random(seed);
            double phase = 0, level = 0;
            using (var writer = new WaveFileWriter(path, new WaveFormat(rate, channels)))
                for (int i = 0; i < 4 * rate; i++)
                {
                    // rate / 10 samples is 0.1 s (4800 at 48000 Hz), so the noise level changes 40
                    // times in the 4 s.
                    if (i % (rate / 10) == 0)
                        level = rnd.NextDouble();
                    // The frequency starts at 200 + 100·seed Hz and rises 400 Hz per second, so
                    // seed 1 sweeps from 300 to 1900 Hz. Different seeds give different sweeps and
                    // noise.
                    phase += 2 * Math.PI * (200 + 100 * seed + 400.0 * i / rate) / rate;
                    // The peak is at most 0.3 + 0.2 = 0.5, so samples stay inside the float range
                    // of -1 to 1.
                    float v = (float)(0.3 * level * (rnd.NextDouble() * 2 - 1) + 0.2 * Math.Sin(phase));
                    // The same value goes to every channel, so stereo files hold identical
                    // channels.
                    for (int c = 0; c < channels; c++)
                        writer.WriteSample(v);
                }
            return path;
        }

        /// <summary>Plays the files one after another, then 4 s of silence, through the provider, as an output pulls audio.</summary>
        private static void Play(FingerPrintingSampleProvider provider, params string[] files)
        {
            var readers = Array.ConvertAll(files, f => (ISampleProvider)new WaveFileReader(f).ToSampleProvider());
            // The last file gets 4 s of trailing silence, so the matcher still sees audio after
            // the final asset ends; total below counts those 4 s.
            readers[readers.Length - 1] = new OffsetSampleProvider(readers[readers.Length - 1]) { LeadOut = TimeSpan.FromSeconds(4) };
            var source = new ConcatenatingSampleProvider(readers);
            provider.Init(source);
            // One tenth of a second of interleaved samples: 4800 × 2 = 9600 floats at 48000 Hz
            // stereo.
            var buffer = new float[source.WaveFormat.SampleRate / 10 * source.WaveFormat.Channels];
            // With two files at 48000 Hz stereo, (2·4 + 4)·48000·2 = 1,152,000 samples, which is
            // 120 reads of 9600. Each read must come back full.
            int total = (files.Length * 4 + 4) * source.WaveFormat.SampleRate * source.WaveFormat.Channels;
            for (int read = 0; read < total; read += buffer.Length)
                Assert.Equal(buffer.Length, provider.Read(buffer, 0, buffer.Length));
        }

        private static ConcurrentQueue<FingerPrintEventArgs> Matches(FingerPrintingSampleProvider provider, SemaphoreSlim signal)
        {
            var matches = new ConcurrentQueue<FingerPrintEventArgs>();
            // The semaphore is released once per event, so WaitAsync returns on the first match.
            // The queue keeps the events in order for TryDequeue.
            provider.FingerPrintMatched += (s, e) => { matches.Enqueue(e); signal.Release(); };
            return matches;
        }

        [Fact]
        public async Task FingerprintsAWavFileUnderItsGuid()
        {
            var guid = Guid.NewGuid();
            var fp = await FingerPrintIdentifier.FingerPrint.GetFingerPrint(Wav(1, 48000, 2), guid);
            Assert.Equal(guid, fp.Guid);

            var notWav = Path.GetTempFileName();
            files.Add(notWav);
            File.WriteAllText(notWav, "not audio");
            // ThrowsAnyAsync accepts any exception type, so the check does not depend on which
            // error a non-audio file raises.
            await Assert.ThrowsAnyAsync<Exception>(() => FingerPrintIdentifier.FingerPrint.GetFingerPrint(notWav, Guid.NewGuid()));
        }

        [Fact]
        public async Task RemovedFingerPrintNoLongerMatches()
        {
            string a = Wav(1, 44100, 1), b = Wav(2, 44100, 1);
            var fpA = await FingerPrintIdentifier.FingerPrint.GetFingerPrint(a, Guid.NewGuid());
            var fpB = await FingerPrintIdentifier.FingerPrint.GetFingerPrint(b, Guid.NewGuid());
            using (var provider = new FingerPrintingSampleProvider())
            using (var signal = new SemaphoreSlim(0))
            {
                var matches = Matches(provider, signal);
                provider.AddFingerPrint(fpA);
                provider.AddFingerPrint(fpB);
                // A is removed before playback, so only B's audio may raise an event.
                provider.RemoveFingerPrint(fpA.Guid);

                Play(provider, a, b);

                Assert.True(await signal.WaitAsync(TimeSpan.FromSeconds(30)), "no match for the fingerprint kept");
                Assert.True(matches.TryDequeue(out var match));
                Assert.Equal(fpB.Guid, match.Guid);
                // Half a second after the first event the queue must still be empty: a report for
                // A, or a second report for B, would fail here.
                await Task.Delay(500);
                Assert.Empty(matches);
            }
        }

        [Fact]
        public async Task MatchesWhenItsAudioPassesAndNotForOtherAudio()
        {
            string asset = Wav(1, 48000, 2), other = Wav(3, 48000, 2);
            var fp = await FingerPrintIdentifier.FingerPrint.GetFingerPrint(asset, Guid.NewGuid());
            using (var provider = new FingerPrintingSampleProvider())
            using (var signal = new SemaphoreSlim(0))
            {
                var matches = Matches(provider, signal);
                provider.AddFingerPrint(fp);

                Play(provider, other, asset);

                Assert.True(await signal.WaitAsync(TimeSpan.FromSeconds(30)), "no match for the asset's audio");
                Assert.True(matches.TryDequeue(out var match));
                Assert.Equal(fp.Guid, match.Guid);
                // The other file plays first for 4 s, so the asset starts 4 s into the stream. Its
                // match start must fall within ±0.5 s of that.
                Assert.InRange(match.ResultEntry.QueryMatchStartsAt, 3.5, 4.5);
                await Task.Delay(500);
                Assert.Empty(matches);
            }
        }

        [Fact]
        public void PassesAudioThroughUnchangedAtAnOffset()
        {
            var file = Wav(3, 48000, 2);
            var expected = new float[960];
            // The expected values are the first 960 samples (480 stereo frames), read straight
            // from the file.
            new WaveFileReader(file).ToSampleProvider().Read(expected, 0, expected.Length);
            using (var provider = new FingerPrintingSampleProvider())
            {
                provider.Init(new WaveFileReader(file));
                var buffer = new float[1000];
                // The read starts at offset 40, and only the samples written from there are
                // compared.
                provider.Read(buffer, 40, expected.Length);
                Assert.Equal(expected, new ArraySegment<float>(buffer, 40, expected.Length));
            }
        }

        [Fact]
        public void ShortReadIsFilledWithSilence()
        {
            // With ReadFully false, the buffer returns only the 400 bytes it holds (100 float
            // samples) and does not pad. Any padding must therefore come from the provider.
            var source = new BufferedWaveProvider(WaveFormat.CreateIeeeFloatWaveFormat(48000, 2)) { ReadFully = false };
            source.AddSamples(new byte[400], 0, 400);
            using (var provider = new FingerPrintingSampleProvider())
            {
                provider.Init(source);
                var buffer = new float[960];
                // Pre-filling with 1 shows that the zeros are written by the provider and are not
                // what a new array already holds.
                for (int i = 0; i < buffer.Length; i++) buffer[i] = 1;
                Assert.Equal(960, provider.Read(buffer, 0, 960));
                Assert.All(buffer, s => Assert.Equal(0f, s));
            }
        }
    }
}
