/*
 * Passes audio from a source through unchanged while copying it, as mono at 5512 Hz, into a
 * realtime query against an in-memory store of fingerprints. Each Read pushes the source samples
 * into a buffer, pulls the matching number of resampled samples, and queues them once at least
 * 10240 have gathered. Init must run before Read. Matches raise FingerPrintMatched until Dispose
 * cancels the query.
 */
using NAudio.Wave;
using SoundFingerprinting.Audio;
using SoundFingerprinting.Command;
using SoundFingerprinting.Configuration;
using SoundFingerprinting.Data;
using SoundFingerprinting.InMemory;
using SoundFingerprinting.Query;
using SoundFingerprinting.Strides;
using System;
using System.Collections.Concurrent;
using System.Threading;
using SoundFingerprintingQueryCommandBuilder = SoundFingerprinting.Builder.QueryCommandBuilder;

namespace FingerPrintIdentifier
{
    public class FingerPrintingSampleProvider : ISampleProvider, IDisposable
    {
        private static readonly WaveFormat _FPFormat = new WaveFormat(5512, 1);

        private InMemoryModelService modelService;

        private BufferedWaveProvider bufferedWaveProvider;

        private ISampleProvider resampler;

        private BlockingCollection<AudioSamples> audioSampleCollection;

        private float[] tempSamples;
        private CancellationTokenSource tokenSource;

        public event EventHandler<FingerPrintEventArgs> FingerPrintMatched;

        public ISampleProvider Source { get; private set; }
        public WaveFormat WaveFormat => Source?.WaveFormat;

        /// <summary>
        /// Always reports count as read, even when the source returned fewer samples (the rest is
        /// silence), so the output never signals end of stream.
        /// </summary>
        public int Read(float[] buffer, int offset, int count)
        {
            float[] arr = new float[count];
            int samplesRead = Source.Read(arr, 0, count);
            // BlockCopy counts bytes, so each offset and length is multiplied by the 4 bytes of a
            // float.
            System.Buffer.BlockCopy(arr, 0, buffer, offset * 4, samplesRead * 4);
            Array.Clear(buffer, offset + samplesRead, count - samplesRead);

            var bufferToByte = new WaveBuffer(samplesRead * 4);
            System.Buffer.BlockCopy(arr, 0, bufferToByte.FloatBuffer, 0, samplesRead * 4);

            bufferedWaveProvider.AddSamples(bufferToByte.ByteBuffer, 0, (samplesRead * 4));

            // Turns source samples into frames, then seconds, then 5512 Hz samples. For example,
            // 4410 stereo samples at 44100 Hz give 2205 frames, 0.05 s and 275.6 samples.
            var samplesRequired = (((double)samplesRead / WaveFormat.Channels) / WaveFormat.SampleRate) * _FPFormat.SampleRate;
            var samples = (int)samplesRequired;
            // The fraction dropped by truncation is carried across calls; once it exceeds 1, one
            // extra sample is requested, so rounding down loses nothing over time.
            remainder += samplesRequired - samples;
            if (remainder > 1)
            {
                remainder--;
                samples++;
            }
            offset = 0;
            // Samples left over from earlier calls go first, and the new ones are read in after
            // them.
            if (tempSamples != null)
            {
                arr = new float[tempSamples.Length + samples];
                offset += tempSamples.Length;
                System.Buffer.BlockCopy(tempSamples, 0, arr, 0, offset*4);
                tempSamples = null;
            }
            else
            {
                arr = new float[samples];
            }
            var resampledCount = resampler.Read(arr, offset, samples);
            var totalLength = offset + resampledCount;

            // The resampler may return fewer samples than requested, so the array is trimmed to
            // the part actually filled.
            Array.Resize(ref arr, totalLength);

            // Chunks under 10240 samples (about 1.86 s at 5512 Hz) are held back and prepended on
            // the next call instead of being queued.
            if(arr.Length >= 10240)
            {
                audioSampleCollection.Add(new AudioSamples(arr, "input", _FPFormat.SampleRate));
            }
            else
            {
                tempSamples = arr;
            }



            return count;
        }

        double remainder = 0;

        public FingerPrintingSampleProvider()
        {
            modelService = new InMemoryModelService();
        }

        public void Init(ISampleProvider source)
        {
            Source = source;
            // The buffer holds raw audio in the source format, and the resampler pulls from it.
            // Because of this, Read adds samples before it reads the resampler.
            bufferedWaveProvider = new BufferedWaveProvider(WaveFormat);
            resampler = new NAudio.Wave.SampleProviders.WdlResamplingSampleProvider(bufferedWaveProvider.ToSampleProvider().ToMono(), _FPFormat.SampleRate);

            tokenSource = new CancellationTokenSource();

            StartMatching(tokenSource.Token);
        }

        /// <summary>
        /// Creates the collection before the first await, so it already exists when Init returns.
        /// Any exception from the query ends matching without notice.
        /// </summary>
        private async void StartMatching(CancellationToken token)
        {
            audioSampleCollection = new BlockingCollection<AudioSamples>();

            try
            {
                var query = await SoundFingerprintingQueryCommandBuilder.Instance.BuildRealtimeQueryCommand()
                    .From(new BlockingRealtimeCollection<AudioSamples>(audioSampleCollection))
                    .WithRealtimeQueryConfig(config =>
                    {
                        config.ResultEntryFilter = new TrackMatchLengthEntryFilter(1);
                        // Each accepted result parses the track id back into a Guid;
                        // AddFingerPrint stores that id as the Guid's string form.
                        config.SuccessCallback = resultEntry =>
                        {
                            FingerPrintMatched?.Invoke(this, new FingerPrintEventArgs()
                            {
                                Guid = Guid.Parse(resultEntry.Track.Id),
                                ResultEntry = resultEntry
                            });
                        };
                        config.ErrorCallback = RealtimeQueryError;
                        config.Stride = new StaticStride(0, 0);

                        return config;
                    }).UsingServices(modelService).Query(tokenSource.Token);

            } catch (Exception ex)
            {
                return;
            }
        }

        private void RealtimeQueryError(Exception exception, Hashes hashes)
        {
        }

        public void Init(IWaveProvider source)
        {
            Init(source.ToSampleProvider());
        }

        public void AddFingerPrint(FingerPrint fingerPrint)
        {
            // A FingerPrint built without GetFingerPrint passes null hashes here.
            modelService.Insert(new TrackInfo(fingerPrint.Guid.ToString(), "", ""), fingerPrint.Hashes);
        }

        public void RemoveFingerPrint(FingerPrint fingerPrint)
        {
            RemoveFingerPrint(fingerPrint.Guid);
        }

        public void RemoveFingerPrint(Guid guid)
        {
            modelService.DeleteTrack(guid.ToString());
        }

        public void Dispose()
        {
            // Cancelling the token ends the realtime query; the model service and the buffers are
            // not released.
            tokenSource?.Cancel();
        }
    }
}
