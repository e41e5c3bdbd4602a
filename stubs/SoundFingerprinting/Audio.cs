// Stand-in for SoundFingerprinting: mono audio blocks and the WAV reader, reading with NAudio and
// resampling with its WDL resampler (which runs on every platform).
using NAudio.Wave;
using NAudio.Wave.SampleProviders;
using System.Collections.Generic;

namespace SoundFingerprinting.Audio
{
    public class AudioSamples
    {
        public AudioSamples(float[] samples, string origin, int sampleRate)
        {
            Samples = samples;
            Origin = origin;
            SampleRate = sampleRate;
        }

        public float[] Samples { get; }
        public string Origin { get; }
        public int SampleRate { get; }
        public double Duration => (double)Samples.Length / SampleRate;
    }

    public class SoundFingerprintingAudioService
    {
        /// <summary>Reads a WAV file, mixed down to mono and resampled to sampleRate.</summary>
        public AudioSamples ReadMonoSamplesFromFile(string pathToSourceFile, int sampleRate)
        {
            using (var reader = new WaveFileReader(pathToSourceFile))
            {
                ISampleProvider source = reader.ToSampleProvider().ToMono();
                if (source.WaveFormat.SampleRate != sampleRate)
                    source = new WdlResamplingSampleProvider(source, sampleRate);
                var samples = new List<float>();
                var block = new float[sampleRate];
                int read;
                while ((read = source.Read(block, 0, block.Length)) > 0)
                    for (int i = 0; i < read; i++)
                        samples.Add(block[i]);
                return new AudioSamples(samples.ToArray(), pathToSourceFile, sampleRate);
            }
        }
    }
}
