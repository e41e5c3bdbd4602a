// Stand-in for PortAudioSharp: a PortAudio callback stream over Debian's libportaudio2.
using System;
using System.Runtime.InteropServices;

namespace PortAudioSharp
{
    public unsafe class Stream
    {
        public delegate StreamCallbackResult Callback(IntPtr input, IntPtr output, uint frameCount, ref StreamCallbackTimeInfo timeInfo, StreamCallbackFlags statusFlags, IntPtr userData);

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        public delegate void FinishedCallback(IntPtr userData);

        // The delegates stay referenced here while PortAudio may call them.
        private readonly Callback callback;
        private readonly Native.StreamCallback nativeCallback;
        private FinishedCallback finishedCallback;
        private GCHandle userDataHandle;
        private IntPtr stream;
        private volatile bool aborting;

        /// <summary>
        /// Opens the stream; userData reaches the callbacks as a handle that GetUserData turns back
        /// into the object. Throws when PortAudio refuses to open it.
        /// </summary>
        public Stream(StreamParameters? inputParameters, StreamParameters? outputParameters, double sampleRate, uint framesPerBuffer, StreamFlags streamFlags, Callback callback, object userData)
        {
            this.callback = callback;
            nativeCallback = OnCallback;
            userDataHandle = GCHandle.Alloc(userData);

            StreamParameters input = inputParameters.GetValueOrDefault();
            StreamParameters output = outputParameters.GetValueOrDefault();
            Error error = Native.Pa_OpenStream(out stream, inputParameters.HasValue ? &input : null, outputParameters.HasValue ? &output : null,
                sampleRate, framesPerBuffer, streamFlags, nativeCallback, GCHandle.ToIntPtr(userDataHandle));
            if (error != Error.NoError)
            {
                userDataHandle.Free();
                stream = IntPtr.Zero;
                throw new InvalidOperationException("PortAudio could not open the stream: " + PortAudio.ErrorText(error));
            }
        }

        // Closes the native stream once nothing holds this object any more.
        ~Stream()
        {
            if (stream != IntPtr.Zero)
                Native.Pa_CloseStream(stream);
            if (userDataHandle.IsAllocated)
                userDataHandle.Free();
        }

        public static T GetUserData<T>(IntPtr userData)
        {
            return (T)GCHandle.FromIntPtr(userData).Target;
        }

        /// <summary>Called, with the user data, when the stream stops or is aborted.</summary>
        public Error SetFinishedCallback(FinishedCallback finishedCallback)
        {
            this.finishedCallback = finishedCallback;
            return Native.Pa_SetStreamFinishedCallback(stream, finishedCallback);
        }

        public Error Start()
        {
            return Native.Pa_StartStream(stream);
        }

        /// <summary>
        /// Stops the stream at once. A call made while an abort is under way (from the finished
        /// callback, on PortAudio's own thread) does nothing: PortAudio would wait on that thread.
        /// </summary>
        public Error Abort()
        {
            if (aborting)
                return Error.StreamIsStopped;
            aborting = true;
            try
            {
                return Native.Pa_AbortStream(stream);
            }
            finally
            {
                aborting = false;
            }
        }

        private StreamCallbackResult OnCallback(IntPtr input, IntPtr output, ulong frameCount, StreamCallbackTimeInfo* timeInfo, StreamCallbackFlags statusFlags, IntPtr userData)
        {
            return callback(input, output, (uint)frameCount, ref *timeInfo, statusFlags, userData);
        }
    }
}
