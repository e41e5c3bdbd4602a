// Stand-in for FDKAAC: the encoder interface that 002_HLS drives (AacEncoder here, and
// LameDLLWrap.Mp3Encoder). The encoders hand the work on to Debian's libavcodec and libmp3lame0.
using System;
using NAudio.Wave;

namespace FDKAAC
{
    public interface IAudioEncoder : IDisposable
    {
        /// <summary>Binds the encoder to its 16-bit PCM source and starts a fresh stream.</summary>
        void Init(IWaveProvider source);

        /// <summary>
        /// Reads up to one frame of PCM from the source and returns at most one encoded frame:
        /// consumed is the number of source bytes read, produced the number of bytes of the
        /// returned array that hold output (0 while the encoder still needs input). With flush
        /// a short last frame is encoded and the encoder emptied, one frame per call.
        /// </summary>
        byte[] EncodeFrame(ref int produced, ref int consumed, bool flush);

        /// <summary>PCM bytes of the source that one encoded frame holds (0 before Init).</summary>
        int FrameSize { get; }

        /// <summary>Target bitrate in bits per second.</summary>
        int BitRate { get; }
    }
}
