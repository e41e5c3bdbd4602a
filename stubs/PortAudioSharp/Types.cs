// Stand-in for PortAudioSharp: PortAudio's structures and constants, laid out as libportaudio2
// has them on Linux x64 (C unsigned long is 64 bits there).
using System;
using System.Runtime.InteropServices;

namespace PortAudioSharp
{
    public enum Error
    {
        NoError = 0,
        NotInitialized = -10000,
        UnanticipatedHostError,
        InvalidChannelCount,
        InvalidSampleRate,
        InvalidDevice,
        InvalidFlag,
        SampleFormatNotSupported,
        BadIODeviceCombination,
        InsufficientMemory,
        BufferTooBig,
        BufferTooSmall,
        NullCallback,
        BadStreamPtr,
        TimedOut,
        InternalError,
        DeviceUnavailable,
        IncompatibleHostApiSpecificStreamInfo,
        StreamIsStopped,
        StreamIsNotStopped,
        InputOverflowed,
        OutputUnderflowed,
        HostApiNotFound,
        InvalidHostApi,
        CanNotReadFromACallbackStream,
        CanNotWriteToACallbackStream,
        CanNotReadFromAnOutputOnlyStream,
        CanNotWriteToAnInputOnlyStream,
        IncompatibleStreamHostApi,
        BadBufferPtr
    }

    /// <summary>
    /// Only Float32 is defined here. PortAudio's sample formats also include paInt32, paInt24,
    /// paInt16, paInt8, paUInt8 and paCustomFormat, plus the paNonInterleaved flag.
    /// </summary>
    public enum SampleFormat : ulong
    {
        Float32 = 0x00000001
    }

    /// <summary>
    /// Only ClipOff is defined here. PortAudio also has paDitherOff, paNeverDropInput and
    /// paPrimeOutputBuffersUsingStreamCallback, plus the platform-specific flag bits.
    /// </summary>
    [Flags]
    public enum StreamFlags : ulong
    {
        NoFlag = 0,
        ClipOff = 0x00000001
    }

    public enum StreamCallbackResult
    {
        Continue = 0,
        Complete = 1,
        Abort = 2
    }

    [Flags]
    public enum StreamCallbackFlags : ulong
    {
        InputUnderflow = 0x00000001,
        InputOverflow = 0x00000002,
        OutputUnderflow = 0x00000004,
        OutputOverflow = 0x00000008,
        PrimingOutput = 0x00000010
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct StreamCallbackTimeInfo
    {
        public double inputBufferAdcTime;
        public double currentTime;
        public double outputBufferDacTime;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct StreamParameters
    {
        public int device;
        public int channelCount;
        public SampleFormat sampleFormat;
        public double suggestedLatency;
        public IntPtr hostApiSpecificStreamInfo;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct DeviceInfo
    {
        public int structVersion;
        [MarshalAs(UnmanagedType.LPStr)] public string name;
        public int hostApi;
        public int maxInputChannels;
        public int maxOutputChannels;
        public double defaultLowInputLatency;
        public double defaultLowOutputLatency;
        public double defaultHighInputLatency;
        public double defaultHighOutputLatency;
        public double defaultSampleRate;
    }

    [StructLayout(LayoutKind.Sequential)]
    public struct VersionInfo
    {
        public int versionMajor;
        public int versionMinor;
        public int versionSubMinor;
        [MarshalAs(UnmanagedType.LPStr)] public string versionControlRevision;
        [MarshalAs(UnmanagedType.LPStr)] public string versionText;
    }
}
