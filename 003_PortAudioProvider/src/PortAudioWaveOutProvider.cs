/*
 * Plays an NAudio wave provider through a PortAudio output device as 32-bit float samples behind
 * NAudio's IWavePlayer interface. Init stores the provider and sizes the read buffer for 960
 * frames of its channels. Play opens and starts a stream at the provider's sample rate and channel
 * count, and its native callback pulls floats from the provider and pads the rest with silence.
 * When the provider runs dry the callback completes the stream, and the finished callback queues
 * Stop on the thread pool. Stop, Dispose and Init all end the stream through StopPlaying, and a
 * lock keeps starting and stopping apart.
 */
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using System.Threading;
using NAudio.Wave;
using PortAudioSharp;
using DeviceInfo = PortAudioSharp.DeviceInfo;

namespace PortAudioProvider
{


    public class PortAudioWaveOutProvider : IWavePlayer
    {
        public event EventHandler<StoppedEventArgs> PlaybackStopped;

        public int DesiredLatency { get; set; }
        public int NumberOfBuffers { get; set; }
        /// <summary>
        /// -1 until set; Play passes it straight to GetDeviceInfo and the stream parameters, so it
        /// needs a DeviceId from GetAvailableOutputDevices first.
        /// </summary>
        public int DeviceNumber { get; set; } = -1;

        /// <summary>
        /// Held while the stream starts and throughout Stop, so a stop cannot abort a stream that
        /// is still starting.
        /// </summary>
        private readonly object waveOutLock;
        private readonly SynchronizationContext syncContext;
        private GCHandle streamHandle;
        private Stream outputStream;
        private IWaveProvider waveStream;
        /// <summary>
        /// Volatile because PortAudio's finished-callback thread reads it while other threads set
        /// it.
        /// </summary>
        private volatile PlaybackState playbackState;
        private AutoResetEvent callbackEvent;

        public WaveFormat OutputWaveFormat => waveStream.WaveFormat;
        public PlaybackState PlaybackState => playbackState;

        /// <summary>
        /// Always reports 1, and assigned values are ignored, so any gain has to be applied inside
        /// the provider.
        /// </summary>
        public float Volume { get { return 1; } set { } }

        public static void InitializePortAudio()
        {
            var version = PortAudio.VersionInfo;
            PortAudio.Initialize();
        }



        /// <summary>
        /// Lists every device with at least one output channel, using its index as DeviceId; on an
        /// exception the message is written to the console and the devices found so far are
        /// returned.
        /// </summary>
        public static List<DeviceItem> GetAvailableOutputDevices()
        {
            var outputDevices = new List<DeviceItem>();

            try
            {
                // Make sure PortAudio is initialized
                InitializePortAudio();

                // Get the total number of devices
                var deviceCount = PortAudio.DeviceCount;

                // Enumerate all devices and filter those with output capability
                for (int i = 0; i < deviceCount; i++)
                {
                    var deviceInfo = PortAudio.GetDeviceInfo(i);
                    if (deviceInfo.maxOutputChannels > 0)
                    {
                        var deviceItem = new DeviceItem
                        {
                            DeviceId = i,
                            DeviceName = deviceInfo.name,
                            Device = deviceInfo
                        };
                        outputDevices.Add(deviceItem);
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error retrieving input devices: " + ex.Message);
            }

            return outputDevices;
        }
        public PortAudioWaveOutProvider()
        {
            syncContext = SynchronizationContext.Current;
            if (syncContext != null)
            {
                // ASP.NET contexts are dropped, so PlaybackStopped is raised directly rather than
                // posted to a request context.
                if (syncContext.GetType().Name == "LegacyAspNetSynchronizationContext" ||
                    syncContext.GetType().Name == "AspNetSynchronizationContext")
                {
                    syncContext = null;
                }
            }

            // Only Init's byte-size calculation reads these two values.
            DesiredLatency = 300;
            NumberOfBuffers = 2;
            waveOutLock = new object();
        }

        public void Init(IWaveProvider waveProvider)
        {
            InitializePortAudio();
            // A new instance is already Stopped, the enum's default, so the first Init passes this
            // check; Init throws only while a stream is playing.
            if (playbackState != PlaybackState.Stopped)
            {
                throw new InvalidOperationException("Can't re-initialize during playback");
            }

            // Closes any previous callback event and aborts any stream left from earlier use
            // before the new provider is stored.
            CloseWaveOut();


            callbackEvent = new AutoResetEvent(false);
            waveStream = waveProvider;
            // Rounds the per-buffer latency up: (300 + 2 − 1) / 2 = 150 ms, converted to a byte
            // count for the provider's format.
            int bufferSize = waveProvider.WaveFormat.ConvertLatencyToByteSize((DesiredLatency + NumberOfBuffers - 1) / NumberOfBuffers);
            // Sets the callback's read size to 960 frames × the provider's channels (1920 floats
            // for stereo).
            InitializeAudioResources(960, waveProvider.WaveFormat.Channels);

            playbackState = PlaybackState.Stopped;
        }


        ////---Output Provider------
        float[] dataBuffer;
        /// <summary>
        /// Floats read per callback: 960 × channels.
        /// </summary>
        int totalFloats;
        float[] samples;
        byte[] byteSamples;

        /// <summary>
        /// Sets dataBuffer and totalFloats together; for 960 frames of stereo both come to 1920
        /// floats.
        /// </summary>
        public void InitializeAudioResources(int bufferSize, int channels)
        {
            dataBuffer = new float[bufferSize * channels];
            totalFloats = bufferSize * channels;
        }


        /// <summary>
        /// Throws before Init; while playing it does nothing, so a second Play does not open a
        /// second stream.
        /// </summary>
        public void Play()
        {
            if (waveStream == null)
            {
                throw new InvalidOperationException("Must call Init first");
            }

            if (playbackState == PlaybackState.Stopped)
            {
                // Playing is set before the stream exists, so a finished callback or a Stop on
                // another thread sees an active player.
                playbackState = PlaybackState.Playing;
                callbackEvent.Set();

                var data = new OutputData(this.waveStream);

                // DeviceNumber is used exactly as set, with its default low output latency as the
                // suggestion.
                DeviceInfo outputDeviceInfo = PortAudio.GetDeviceInfo(DeviceNumber);
                StreamParameters outputParams = new StreamParameters
                {
                    device = DeviceNumber,
                    channelCount = OutputWaveFormat.Channels,
                    sampleFormat = SampleFormat.Float32,
                    suggestedLatency = outputDeviceInfo.defaultLowOutputLatency,
                    hostApiSpecificStreamInfo = IntPtr.Zero,
                };


                Stream.Callback outputCB = Callback;
                // The stream runs at the provider's sample rate and channel count, 960 frames per
                // buffer, as Float32.
                outputStream = new Stream(null, outputParameters: outputParams, sampleRate: OutputWaveFormat.SampleRate, framesPerBuffer: 960, StreamFlags.ClipOff, outputCB, userData: data);
                // Keeps the stream object from being collected while native callbacks reference
                // it; StopPlaying frees it.
                streamHandle = GCHandle.Alloc(outputStream);
                // When the stream finishes by itself, Stop aborts it and releases its handle, under
                // the lock that Start holds: PortAudio may not abort a stream that is still starting.
                outputStream.SetFinishedCallback(StopPlaying);
                lock (waveOutLock)
                    outputStream.Start();



            }
        }

        private void StopPlaying(IntPtr userDataPtr)
        {
            try
            {
                // Runs on PortAudio's thread, which cannot abort its own stream: after Stop there is
                // nothing left to do; when the source ended, Stop runs on another thread once Play
                // has started the stream.
                Stream ended = outputStream;
                // The queued Stop checks that the finished stream is still the current one, so it
                // never ends a stream that a later Play started.
                if (playbackState != PlaybackState.Stopped)
                    ThreadPool.QueueUserWorkItem(_ => { lock (waveOutLock) if (outputStream == ended) Stop(); });

            }
            catch (Exception ex)
            {
                Console.WriteLine("Error stopping recording: " + ex.Message);
            }
        }

        /// <summary>
        /// Aborts and releases the current stream without changing playbackState or raising events;
        /// abort errors are logged and the handle is still freed.
        /// </summary>
        public void StopPlaying()
        {
            try
            {
                if (outputStream != null)
                    outputStream.Abort();
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error stopping recording: " + ex.Message);
            }
            // After the first call outputStream is null, so later calls neither abort nor free
            // again.
            if (outputStream != null)
            {
                streamHandle.Free();
                outputStream = null;
            }
        }

        public void Pause()
        {
            
        }

        private void Resume()
        {
            
        }

        /// <summary>
        /// Under the lock, only the first call after Play sets Stopped, signals the event, aborts
        /// the stream and raises PlaybackStopped with a null exception, meaning a normal stop;
        /// later calls do nothing.
        /// </summary>
        public void Stop()
        {
            lock (waveOutLock)
            {
                if (playbackState != PlaybackState.Stopped)
                {
                    playbackState = PlaybackState.Stopped;
                    callbackEvent.Set();
                    StopPlaying();
                    RaisePlaybackStoppedEvent(null);
                }
            }
        }

        public void Dispose()
        {
            GC.SuppressFinalize(this);
            Dispose(true);
        }

        /// <summary>
        /// Stops first, so PlaybackStopped is raised before the event and stream are released; the
        /// finalizer path skips only DisposeBuffers.
        /// </summary>
        protected void Dispose(bool disposing)
        {
            Stop();
            if (disposing)
            {
                DisposeBuffers();
            }
            CloseWaveOut();
        }

        /// <summary>
        /// Closes and clears callbackEvent, then aborts any remaining stream; Init also runs this
        /// before reuse.
        /// </summary>
        private void CloseWaveOut()
        {
            if (callbackEvent != null)
            {
                callbackEvent.Close();
                callbackEvent = null;
            }
            StopPlaying();
        }

        private void DisposeBuffers()
        {

        }

        ~PortAudioWaveOutProvider()
        {
            Dispose(false);
        }

        private void RaisePlaybackStoppedEvent(Exception e)
        {
            // Copied to a local so the null check and the call use the same handler list even if
            // subscribers change in between.
            var handler = PlaybackStopped;
            if (handler != null)
            {
                if (this.syncContext == null)
                {
                    handler(this, new StoppedEventArgs(e));
                }
                else
                {
                    this.syncContext.Post(state => handler(this, new StoppedEventArgs(e)), null);
                }
            }
        }



        /// <summary>
        /// Reads up to one buffer of floats through ToSampleProvider, then fills the whole device
        /// buffer. Anything past the read count is written as silence; when the provider gives
        /// nothing, the stream completes.
        /// </summary>
        unsafe StreamCallbackResult Callback(
        IntPtr input, IntPtr output,
        uint frameCount,
        ref StreamCallbackTimeInfo timeInfo,
        StreamCallbackFlags statusFlags,
        IntPtr userData)
        {
            // waveprovider is the provider Init stored, passed in through OutputData as the
            // stream's user data; ToSampleProvider turns its output into floats for the read.
            OutputData data = Stream.GetUserData<OutputData>(userData);
            //Get External Audio
            int readTotalFloats = data.waveprovider.ToSampleProvider().Read(dataBuffer, 0, dataBuffer.Length);
            //Process Output Data
            float* pOutSampleBuffer = (float*)(output);
            // frameCount × channels floats. This assumes frameCount is at most 960, the frames
            // dataBuffer holds.
            for (uint i = 0; i < frameCount * OutputWaveFormat.Channels; i++)
            {
                // Example with stereo and a read of 1000 floats: floats 0–999 are copied,
                // 1000–1919 are written as zeros and the stream continues; a later read of 0 gives
                // a silent buffer and Complete.
                if (i < readTotalFloats)
                {
                    *pOutSampleBuffer++ = dataBuffer[i];
                }
                else
                {
                    *pOutSampleBuffer++ = 0.0F;
                }
            }

            // After Complete, PortAudio finishes the stream and calls StopPlaying(IntPtr), which
            // queues Stop.
            return readTotalFloats > 0 ? StreamCallbackResult.Continue : StreamCallbackResult.Complete;
        }


    }
}
