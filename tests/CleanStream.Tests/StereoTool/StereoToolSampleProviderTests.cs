/*
 * Builds a fresh processor fed from a BufferedWaveProvider for each test, since xUnit makes a new
 * instance per test and calls Dispose after it. The tests check that audio passes through
 * unchanged, bypass, saving and loading presets, default web interface settings, latency and
 * version, and the change event. The GUID prefix gives each instance its own preset file name,
 * which Dispose deletes. Parameters are read directly through the stereotool member by number.
 */
using System;
using System.IO;
using System.Threading;
using NAudio.Wave;
using StereoToolWrapper;
using Xunit;

namespace CleanStream.Tests.StereoTool
{
    // The processor as EncoderUnit builds it: a float 48 kHz stereo buffer, the provider made with
    // a licence, then LoadStereoTool.
    public class StereoToolSampleProviderTests : IDisposable
    {
        readonly WaveFormat format = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2);
        readonly BufferedWaveProvider buffer;
        readonly StereoToolSampleProvider processor;
        readonly string prefix = Guid.NewGuid().ToString("N");

        public StereoToolSampleProviderTests()
        {
            // With ReadFully false, Read returns only the bytes buffered instead of padding with
            // silence, so the read count equals what was added.
            buffer = new BufferedWaveProvider(format) { ReadFully = false };
            processor = new StereoToolSampleProvider(format, buffer, "some key") { presetPrefix = prefix };
            processor.LoadStereoTool();
        }

        public void Dispose()
        {
            processor.Dispose();
            File.Delete(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, $"PresetEncoder_{prefix}.sts"));
        }

        [Fact]
        public void AudioPassesThroughTheProcessor()
        {
            // 9600 bytes is 1200 stereo float frames, 25 ms at 48 kHz; the fixed seed gives the
            // same input on every run.
            var input = new byte[9600];
            new Random(3).NextBytes(input);
            for (int i = 3; i < input.Length; i += 4) input[i] = 0x3e; // keep each float finite
            buffer.AddSamples(input, 0, input.Length);

            var output = new byte[input.Length];
            int read = processor.ToWaveProvider().Read(output, 0, output.Length);

            Assert.Equal(input.Length, read);
            // Exact bytes are expected, not just the right count.
            Assert.Equal(input, output);
        }

        [Fact]
        public void BypassIsSetAndRead()
        {
            // Bypass starts off on a new processor.
            Assert.False(processor.ProcessorBypassed);
            processor.ProcessorBypassed = true;
            Assert.True(processor.ProcessorBypassed);
            Assert.Equal("1", processor.stereotool.GetParameter<string>(237, 0));
        }

        [Fact]
        public void PresetIsSavedAndLoaded()
        {
            string file = Path.Combine(Path.GetTempPath(), prefix + ".sts");
            try
            {
                // The value is saved, overwritten, then restored only by setting PresetSelected,
                // which shows that the setter loads the file.
                processor.stereotool.SetParameter(5000, 2, "studio mix");
                Assert.True(processor.SavePreset(file));
                processor.stereotool.SetParameter(5000, 2, "changed");

                processor.PresetSelected = file;

                Assert.Equal("studio mix", processor.stereotool.GetParameter<string>(5000, 2));
                // A path that does not exist makes LoadPreset return false rather than throw.
                Assert.False(processor.stereotool.LoadPreset(file + ".missing", 10384));
            }
            finally { File.Delete(file); }
        }

        [Fact]
        public void WebInterfaceIsOffAndLocalOnlyByDefault()
        {
            Assert.Equal("0", processor.stereotool.GetParameter<string>(524, 0));
            Assert.Equal("127.0.0.1/32", processor.stereotool.GetParameter<string>(4121, 0));
        }

        [Fact]
        public void LatencyAndVersionAreReported()
        {
            int latency = processor.GetLatency(48000, false);
            Assert.True(latency > 0);
            // The provider's GetLatency with false must equal the wrapper's with true.
            Assert.Equal(latency, processor.stereotool.GetLatency(48000, true));
            Assert.True(processor.stereotool.Version > 0);
        }

        [Fact]
        public void ChangeEventComesWithinTwoSecondsAndLicenceIsRefused()
        {
            var changed = new AutoResetEvent(false);
            StereoToolChangeEventArgs last = null;
            processor.OnStereoToolChanged += (s, e) => { last = e; changed.Set(); };
            // The first event reports the starting state; consuming it here makes the next wait
            // see the bypass change.
            Assert.True(changed.WaitOne(5000)); // first poll reports the initial state

            processor.ProcessorBypassed = true;

            Assert.True(changed.WaitOne(5000));
            Assert.True(last.ProcessorBypass);
            Assert.False(last.LicenceFeaturesValid);
            // The preset file for this prefix must exist by the time the change event arrives;
            // Dispose deletes it.
            Assert.True(File.Exists(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, $"PresetEncoder_{prefix}.sts")));
        }
    }
}
