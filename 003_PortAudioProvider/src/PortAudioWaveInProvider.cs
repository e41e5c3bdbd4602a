/*
 * Captures stereo 32-bit float audio from a PortAudio input device and delivers it through
 * NAudio's IWaveIn events. The constructor initializes PortAudio, sets a 48 kHz stereo float
 * format and sizes the buffers for 960 frames. StartRecording then opens a stream on DeviceNumber
 * whose native callback copies each buffer's floats into a byte array and raises DataAvailable.
 * StopRecording detaches and aborts the stream and frees the handle that keeps it alive. The
 * stream's finished callback raises RecordingStopped, posted to the constructor thread's
 * synchronization context when there is one.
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
    public class PortAudioWaveInProvider : IWaveIn
    {
        public event EventHandler<WaveInEventArgs> DataAvailable;
        public event EventHandler<StoppedEventArgs> RecordingStopped;

        private readonly AutoResetEvent callbackEvent;
        private readonly SynchronizationContext syncContext;
        /// <summary>
        /// Keeps the stream object from being collected while native code may still call into it;
        /// allocated in StartRecording and freed in StopRecording.
        /// </summary>
        private GCHandle streamHandle;
        private Stream inputStream;

        private int deviceIndexIn;
        private int deviceIndexOut;

        public int BufferMilliseconds { get; set; } 
        public int NumberOfBuffers { get; set; }
        /// <summary>
        /// PortAudio device index opened by StartRecording; 0 unless set, and the DeviceId values
        /// from GetAvailableInputDevices are indexes of this kind.
        /// </summary>
        public int DeviceNumber { get; set; }
        private WaveFormat _waveFormat;

        public PortAudioWaveInProvider()
        {
            InitializePortAudio();
            callbackEvent = new AutoResetEvent(false);
            // Captured here so RecordingStopped can be posted back to the creating thread; on
            // threads without a context this is null and handlers run on the calling thread.
            syncContext = SynchronizationContext.Current;
            WaveFormat = WaveFormat.CreateIeeeFloatWaveFormat(48000, 2);

            // 960 frames × 2 channels = 1920 floats, or 7680 bytes per DataAvailable; this has to
            // match the 960 frames and 2 channels that StartRecording opens, because the callback
            // copies this count every time.
            InitializeAudioResources(960, 2);
        }


        /// <summary>
        /// Initializes the PortAudio library; it runs again from every constructor and every device
        /// listing.
        /// </summary>
        public static void InitializePortAudio()
        {
            var version = PortAudio.VersionInfo;
            PortAudio.Initialize();
        }


        /// <summary>
        /// Lists every device reporting at least one input channel, using its index as DeviceId. On
        /// any exception the message goes to the console and the devices found so far are returned,
        /// so an empty list can mean either no input devices or a failure before the first one.
        /// </summary>
        public static List<DeviceItem> GetAvailableInputDevices()
        {
            var inputDevices = new List<DeviceItem>();

            try
            {
                // Make sure PortAudio is initialized
                InitializePortAudio();

                // Get the total number of devices
                var deviceCount = PortAudio.DeviceCount;

                // Enumerate all devices and filter those with input capability
                for (int i = 0; i < deviceCount; i++)
                {
                    var deviceInfo = PortAudio.GetDeviceInfo(i);
                    if (deviceInfo.maxInputChannels > 0)
                    {
                        var deviceItem = new DeviceItem
                        {
                            DeviceId = i,
                            DeviceName = deviceInfo.name,
                            Device = deviceInfo
                        };
                        inputDevices.Add(deviceItem);
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error retrieving input devices: " + ex.Message);
            }

            return inputDevices;
        }

        public WaveFormat WaveFormat {
            get { return _waveFormat; }
            set { _waveFormat = value; } 
        }
        /// <summary>
        /// Set by StartRecording and cleared by StopRecording.
        /// </summary>
        bool isRecording = false;
        public void Dispose()
        {
            StopRecording();
        }



        //-------Method Definitions----------
        /// <summary>Initializes used resources</summary>
        /// <param name="bufferSize">Buffer size in samples</param>
        /// <param name="channels">Number of channels</param>
        public void InitializeAudioResources(int bufferSize, int channels)
        {
            dataBuffer = new float[bufferSize * channels];
            // totalFloats is the number of floats the callback copies on each call, whatever
            // frameCount the stream reports.
            totalFloats = bufferSize * channels;
            samples = new float[totalFloats];
            // Four bytes per float, so 1920 floats need 7680 bytes.
            byteSamples = new byte[totalFloats * 4];
        }





        float[] dataBuffer;
        float[] samples;
        byte[] byteSamples;
        int totalFloats;

        public void StartRecording()
        {
            var inputData = new InputData();

            // The device's default low input latency becomes the suggested latency.
            DeviceInfo inputDeviceInfo = PortAudio.GetDeviceInfo(DeviceNumber);

            // Channel count is fixed at 2 here, whatever channel count WaveFormat is later set to.
            StreamParameters inputParams = new StreamParameters
            {
                device = DeviceNumber,
                channelCount = 2,
                sampleFormat = SampleFormat.Float32,
                suggestedLatency = inputDeviceInfo.defaultLowInputLatency,
                hostApiSpecificStreamInfo = IntPtr.Zero,
            };
            Stream.Callback inputCB = Callback;

            // Input-only stream (no output parameters) at WaveFormat.SampleRate with 960 frames
            // per buffer; ClipOff turns off PortAudio's clipping of out-of-range samples.
            inputStream = new Stream(inputParameters: inputParams, null, sampleRate: WaveFormat.SampleRate, framesPerBuffer: 960, StreamFlags.ClipOff, inputCB, userData: inputData);
            streamHandle = GCHandle.Alloc(inputStream);
            // StopRecording(IntPtr) runs when the stream finishes, including after an abort.
            inputStream.SetFinishedCallback(StopRecording);
            inputStream.Start();
            isRecording = true;
        }

        /// <summary>
        /// Posts through the captured context instead of invoking directly, so handlers run on the
        /// thread that created the provider rather than on PortAudio's thread.
        /// </summary>
        private void RaiseRecordingStoppedEvent(Exception e)
        {
            EventHandler<StoppedEventArgs> handler = RecordingStopped;

            if (handler != null)
            {
                if (syncContext == null)
                {
                    handler(this, new StoppedEventArgs(e));
                }
                else
                {
                    syncContext.Post(s => handler(this, new StoppedEventArgs(e)), null);
                }
            }
        }




        /// <summary>
        /// Finished callback on PortAudio's thread: it aborts the stream if one is still set,
        /// raises RecordingStopped with an exception, then runs StopRecording to free the handle.
        /// Errors are only written to the console.
        /// </summary>
        private void StopRecording(IntPtr userDataPtr)
        {
            try
            {
                if (inputStream != null)
                    inputStream.Abort();
                RaiseRecordingStoppedEvent(new Exception("Port Audio Stream Stopped"));
                StopRecording();

            }
            catch (Exception ex)
            {
                Console.WriteLine("Error stopping recording: " + ex.Message);
            }
        }


        /// <summary>
        /// A second call finds inputStream null and only clears isRecording again.
        /// </summary>
        public void StopRecording()
        {
            if (inputStream != null)
            {
                // Cleared before the abort, so the finished callback that the abort raises finds no
                // stream left to stop.
                Stream stream = inputStream;
                inputStream = null;
                stream.Abort();
                streamHandle.Free();
            }
            isRecording = false;
        }


        unsafe StreamCallbackResult Callback(
        IntPtr input, IntPtr output,
        uint frameCount,
        ref StreamCallbackTimeInfo timeInfo,
        StreamCallbackFlags statusFlags,
        IntPtr userData)
        {
            InputData data = Stream.GetUserData<InputData>(userData);
            // input holds interleaved stereo floats from the Float32 input stream.
            float* pSamples = (float*)input.ToPointer();
            //Process Input Data
            for (int i = 0; i < totalFloats; i++)
            {
                // Reinterprets the float's bits as an int and stores them lowest byte first, so
                // byteSamples holds little-endian IEEE floats matching WaveFormat; for example
                // 1.0f has the bits 0x3F800000 and becomes 00 00 80 3F.
                int intBits = *(int*)(pSamples + i);
                byteSamples[i * 4] = (byte)(intBits & 0xFF);
                byteSamples[i * 4 + 1] = (byte)((intBits >> 8) & 0xFF);
                byteSamples[i * 4 + 2] = (byte)((intBits >> 16) & 0xFF);
                byteSamples[i * 4 + 3] = (byte)((intBits >> 24) & 0xFF);
            }

            // Raised on PortAudio's callback thread, not through the sync context; the same
            // byteSamples array is overwritten by the next callback, so handlers that keep the
            // data must copy it.
            DataAvailable?.Invoke(this, new WaveInEventArgs(byteSamples, totalFloats * 4));
            // Continue keeps the stream running until it is aborted.
            return StreamCallbackResult.Continue;
        }



    }
}
