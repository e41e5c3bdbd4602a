/*
 * Main lists the devices, prefers the one named "default" or else the first one, then records and
 * plays with fixed sleeps. The recording goes into a MemoryStream through DataAvailable, and the
 * played frames are counted through NotifyingSampleProvider's Sample event. Returns 1 when either
 * device list is empty and 0 otherwise.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using NAudio.Wave;
using NAudio.Wave.SampleProviders;
using PortAudioProvider;

namespace PortAudioExample
{
    /// <summary>
    /// Lists the PortAudio devices, records one second from the default input through
    /// PortAudioWaveInProvider and plays one second of a 440 Hz tone through PortAudioWaveOutProvider.
    /// Needs libportaudio2. On a machine without a sound card, an ~/.asoundrc holding
    /// "pcm.!default { type null }" gives a default device; being unpaced, it records and plays
    /// faster than real time.
    /// </summary>
    static class Program
    {
        static int Main()
        {
            var inputs = PortAudioWaveInProvider.GetAvailableInputDevices();
            var outputs = PortAudioWaveOutProvider.GetAvailableOutputDevices();
            Console.WriteLine("Input devices:");
            foreach (var device in inputs)
                Console.WriteLine($"  {device.DeviceId}: {device.DeviceName} ({device.Device.maxInputChannels} channels)");
            Console.WriteLine("Output devices:");
            foreach (var device in outputs)
                Console.WriteLine($"  {device.DeviceId}: {device.DeviceName} ({device.Device.maxOutputChannels} channels)");

            var input = inputs.FirstOrDefault(d => d.DeviceName == "default") ?? inputs.FirstOrDefault();
            var output = outputs.FirstOrDefault(d => d.DeviceName == "default") ?? outputs.FirstOrDefault();
            if (input == null || output == null)
            {
                Console.WriteLine("No input or output device.");
                // A nonzero exit code marks the missing device.
                return 1;
            }

            var waveIn = new PortAudioWaveInProvider { DeviceNumber = input.DeviceId };
            var recorded = new MemoryStream();
            // Only the first BytesRecorded bytes of each buffer are stored. The lock guards the
            // stream shared with the report below.
            waveIn.DataAvailable += (s, e) => { lock (recorded) recorded.Write(e.Buffer, 0, e.BytesRecorded); };
            waveIn.RecordingStopped += (s, e) => Console.WriteLine("Recording stopped.");
            waveIn.StartRecording();
            Thread.Sleep(1000);
            waveIn.StopRecording();
            lock (recorded)
                Console.WriteLine($"Recorded {recorded.Length} bytes from {input.DeviceName}: {(double)recorded.Length / waveIn.WaveFormat.AverageBytesPerSecond:F2} s of {waveIn.WaveFormat}");

            // 48000 Hz with 2 channels. Take ends the provider after one second of audio.
            var tone = new SignalGenerator(48000, 2) { Frequency = 440, Gain = 0.2 }.Take(TimeSpan.FromSeconds(1));
            int played = 0;
            var counted = new NotifyingSampleProvider(tone);
            // The Sample event fires once per frame, so a fully played second counts 48000.
            counted.Sample += (s, e) => played++;
            var waveOut = new PortAudioWaveOutProvider { DeviceNumber = output.DeviceId };
            waveOut.PlaybackStopped += (s, e) => Console.WriteLine("Playback stopped.");
            waveOut.Init(counted.ToWaveProvider());
            waveOut.Play();
            // The extra 200 ms gives the one-second tone time to finish before Stop.
            Thread.Sleep(1200);
            waveOut.Stop();
            Console.WriteLine($"Played {played} frames of a 440 Hz tone to {output.DeviceName}.");
            waveOut.Dispose();
            return 0;
        }
    }
}
