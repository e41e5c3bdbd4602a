// Stand-in for PortAudioSharp: the PortAudio calls that 003_PortAudioProvider makes, handed on by
// P/Invoke to Debian's libportaudio2 (libportaudio.so.2).
using System;
using System.Runtime.InteropServices;

namespace PortAudioSharp
{
    public static class PortAudio
    {
        /// <summary>Initializes the library; PortAudio counts the calls, so it may be called again.</summary>
        public static Error Initialize()
        {
            return Native.Pa_Initialize();
        }

        /// <summary>The number of devices, or a negative Error when the library is not initialized.</summary>
        public static int DeviceCount
        {
            get { return Native.Pa_GetDeviceCount(); }
        }

        public static DeviceInfo GetDeviceInfo(int device)
        {
            IntPtr info = Native.Pa_GetDeviceInfo(device);
            if (info == IntPtr.Zero)
                throw new ArgumentOutOfRangeException(nameof(device), device, "No PortAudio device has this index.");
            return Marshal.PtrToStructure<DeviceInfo>(info);
        }

        public static VersionInfo VersionInfo
        {
            get { return Marshal.PtrToStructure<VersionInfo>(Native.Pa_GetVersionInfo()); }
        }

        internal static string ErrorText(Error error)
        {
            return Marshal.PtrToStringAnsi(Native.Pa_GetErrorText(error));
        }
    }

    // PortAudio's C API. unsigned long (frame counts, sample formats, flags) is 64 bits on Linux x64.
    internal static unsafe class Native
    {
        const string Library = "libportaudio.so.2";

        [UnmanagedFunctionPointer(CallingConvention.Cdecl)]
        internal delegate StreamCallbackResult StreamCallback(IntPtr input, IntPtr output, ulong frameCount, StreamCallbackTimeInfo* timeInfo, StreamCallbackFlags statusFlags, IntPtr userData);

        [DllImport(Library, CallingConvention = CallingConvention.Cdecl)]
        internal static extern Error Pa_Initialize();

        [DllImport(Library, CallingConvention = CallingConvention.Cdecl)]
        internal static extern int Pa_GetDeviceCount();

        [DllImport(Library, CallingConvention = CallingConvention.Cdecl)]
        internal static extern IntPtr Pa_GetDeviceInfo(int device);

        [DllImport(Library, CallingConvention = CallingConvention.Cdecl)]
        internal static extern IntPtr Pa_GetVersionInfo();

        [DllImport(Library, CallingConvention = CallingConvention.Cdecl)]
        internal static extern IntPtr Pa_GetErrorText(Error error);

        [DllImport(Library, CallingConvention = CallingConvention.Cdecl)]
        internal static extern Error Pa_OpenStream(out IntPtr stream, StreamParameters* inputParameters, StreamParameters* outputParameters, double sampleRate, ulong framesPerBuffer, StreamFlags streamFlags, StreamCallback streamCallback, IntPtr userData);

        [DllImport(Library, CallingConvention = CallingConvention.Cdecl)]
        internal static extern Error Pa_SetStreamFinishedCallback(IntPtr stream, Stream.FinishedCallback streamFinishedCallback);

        [DllImport(Library, CallingConvention = CallingConvention.Cdecl)]
        internal static extern Error Pa_StartStream(IntPtr stream);

        [DllImport(Library, CallingConvention = CallingConvention.Cdecl)]
        internal static extern Error Pa_AbortStream(IntPtr stream);

        [DllImport(Library, CallingConvention = CallingConvention.Cdecl)]
        internal static extern Error Pa_CloseStream(IntPtr stream);
    }
}
