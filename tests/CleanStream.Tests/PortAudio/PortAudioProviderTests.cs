/*
 * Tests the PortAudio input and output providers against ALSA devices that need no hardware. A
 * static constructor points ALSA at a temporary configuration. In it, "default" discards or
 * supplies audio at once, and "tap" also writes what it plays to the WAV file in Tap. Each test
 * finds its device by name and drives the provider through NAudio's IWaveIn or IWavePlayer. It
 * then waits on events or counters with five-second limits. The record and play tests also check
 * that nothing more arrives 200 ms after the stop event.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using NAudio.Wave;
using NAudio.Wave.SampleProviders;
using PortAudioProvider;
using Xunit;

namespace CleanStream.Tests.PortAudio
{
    // The machine has no sound card: ALSA is pointed, before PortAudio first starts, at a
    // configuration whose default PCM is of type null (it takes and gives audio as fast as asked);
    // the PCM "tap" keeps what is played to it in a WAV file.
    public class PortAudioProviderTests
    {
        /// <summary>
        /// The variable must be set before any test touches PortAudio, and a static constructor
        /// runs once, before the class is first used; the GUID keeps concurrent runs from sharing
        /// one configuration file.
        /// </summary>
        static PortAudioProviderTests()
        {
            string config = Path.Combine(Path.GetTempPath(), $"cleanstream-alsa-{Guid.NewGuid():N}.conf");
            // The "!" makes this definition replace any default PCM ALSA already has; the tap's
            // slave is also null, so writing the file is its only effect.
            File.WriteAllText(config, "pcm.!default {\n    type null\n}\npcm.tap {\n    type file\n    slave.pcm { type null }\n    file \"" + Tap + "\"\n    format wav\n}\n");
            Environment.SetEnvironmentVariable("ALSA_CONFIG_PATH", config);
        }

        /// <summary>
        /// Static field initializers run before the static constructor body, so Tap already holds
        /// its path when the constructor writes it into the configuration.
        /// </summary>
        static readonly string Tap = Path.Combine(Path.GetTempPath(), $"cleanstream-tap-{Guid.NewGuid():N}.wav");

        static int DefaultDevice(System.Collections.Generic.List<DeviceItem> devices)
        {
            // Single throws if no device, or more than one, is named "default", so a configuration
            // that drops or duplicates it fails here.
            return devices.Single(d => d.DeviceName == "default").DeviceId;
        }

        [Fact]
        public void InputAndOutputDevicesAreListed()
        {
            var inputs = PortAudioWaveInProvider.GetAvailableInputDevices();
            var outputs = PortAudioWaveOutProvider.GetAvailableOutputDevices();

            Assert.Contains(inputs, d => d.DeviceName == "default" && d.Device.maxInputChannels > 0);
            Assert.Contains(outputs, d => d.DeviceName == "default" && d.Device.maxOutputChannels > 0);
        }

        [Fact]
        public void RecordsFloatStereoUntilStopped()
        {
            int device = DefaultDevice(PortAudioWaveInProvider.GetAvailableInputDevices());
            IWaveIn waveIn = new PortAudioWaveInProvider { DeviceNumber = device };
            long bytes = 0;
            int size = 0;
            var received = new ManualResetEvent(false);
            var stopped = new ManualResetEvent(false);
            // size keeps only the last buffer's length while bytes keeps the total; Interlocked is
            // used because the handler may run on another thread than the test.
            waveIn.DataAvailable += (s, e) => { size = e.BytesRecorded; Interlocked.Add(ref bytes, e.BytesRecorded); received.Set(); };
            waveIn.RecordingStopped += (s, e) => stopped.Set();

            waveIn.StartRecording();
            Assert.True(received.WaitOne(5000));
            waveIn.StopRecording();

            Assert.True(stopped.WaitOne(5000));
            // Reading the total at the stop event and again 200 ms later shows that no
            // DataAvailable was raised after RecordingStopped.
            long atStop = Interlocked.Read(ref bytes);
            Thread.Sleep(200);
            Assert.Equal(atStop, Interlocked.Read(ref bytes));
            // 960 frames × 2 channels × 4 bytes per float = 7680 bytes, one 20 ms buffer at 48000
            // Hz.
            Assert.Equal(960 * 2 * 4, size);
            Assert.Equal(WaveFormatEncoding.IeeeFloat, waveIn.WaveFormat.Encoding);
            Assert.Equal(48000, waveIn.WaveFormat.SampleRate);
            Assert.Equal(2, waveIn.WaveFormat.Channels);
        }

        [Fact]
        public void PlaysAProviderUntilStopped()
        {
            int device = DefaultDevice(PortAudioWaveOutProvider.GetAvailableOutputDevices());
            // NotifyingSampleProvider raises Sample once per frame, so 48000 counted frames is one
            // second of audio pulled by the player.
            var tone = new NotifyingSampleProvider(new SignalGenerator(48000, 2) { Frequency = 440, Gain = 0.2 });
            long frames = 0;
            tone.Sample += (s, e) => Interlocked.Increment(ref frames);
            IWavePlayer player = new PortAudioWaveOutProvider { DeviceNumber = device };
            var stopped = new ManualResetEvent(false);
            player.PlaybackStopped += (s, e) => stopped.Set();

            player.Init(tone.ToWaveProvider());
            player.Play();
            Assert.Equal(PlaybackState.Playing, player.PlaybackState);
            // SpinUntil only returns false after five seconds; the count assertion after Stop is
            // what fails a short run.
            SpinWait.SpinUntil(() => Interlocked.Read(ref frames) >= 48000, 5000);
            player.Stop();

            Assert.True(stopped.WaitOne(5000));
            Assert.Equal(PlaybackState.Stopped, player.PlaybackState);
            long atStop = Interlocked.Read(ref frames);
            Assert.True(atStop >= 48000);
            Thread.Sleep(200);
            Assert.Equal(atStop, Interlocked.Read(ref frames));
            player.Dispose();
        }

        // Played to its end again and again in one process: the Stop that follows each end must not
        // abort a stream that Play is still starting.
        [Fact]
        public void PlaybackStopsWhenTheSourceEnds()
        {
            var player = new PortAudioWaveOutProvider { DeviceNumber = DefaultDevice(PortAudioWaveOutProvider.GetAvailableOutputDevices()) };
            // An AutoResetEvent clears itself on each successful wait, so every round waits for
            // its own stop rather than an earlier one.
            var stopped = new AutoResetEvent(false);
            int raised = 0;
            player.PlaybackStopped += (s, e) => { Interlocked.Increment(ref raised); stopped.Set(); };

            for (int play = 1; play <= 50; play++)
            {
                // Take cuts the source to 0.02 s, 960 frames, so it ends after about one buffer;
                // Init gets a fresh source on the same player each round.
                player.Init(new SignalGenerator(48000, 2).Take(TimeSpan.FromSeconds(0.02)).ToWaveProvider());
                player.Play();

                Assert.True(stopped.WaitOne(5000));
                Assert.Equal(PlaybackState.Stopped, player.PlaybackState);
                // raised equal to the round number shows exactly one PlaybackStopped per play,
                // none lost or doubled.
                Assert.Equal(play, raised);
            }
            player.Dispose();
        }

        [Fact]
        public void MonoPlaysAsMono()
        {
            var player = new PortAudioWaveOutProvider { DeviceNumber = PortAudioWaveOutProvider.GetAvailableOutputDevices().Single(d => d.DeviceName == "tap").DeviceId };
            player.Init(new SignalGenerator(48000, 1) { Gain = 0.2 }.ToWaveProvider());
            player.Play();
            // Waits until more than 48000 bytes of audio and header have reached the tap file.
            SpinWait.SpinUntil(() => new FileInfo(Tap).Length > 48000, 5000);
            player.Dispose();

            // FileShare.ReadWrite lets the open succeed even if the file is still held open for
            // writing.
            using (var reader = new BinaryReader(File.Open(Tap, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)))
            {
                // In a canonical WAV header the channel count sits at offset 22: 12 bytes of RIFF
                // header, then "fmt " (4), its size (4) and the format tag (2).
                reader.BaseStream.Position = 22;
                Assert.Equal(1, reader.ReadInt16());
            }
            // Only this test uses the tap, so deleting the shared file here leaves nothing for the
            // others.
            File.Delete(Tap);
        }
    }
}
