// Stand-in for FDKAAC: the encoder modes, transports and the mode to audio object type map that
// 001 and 002_HLS use. Encoding is done by Debian's libavcodec (AacEncoder.cs), whose native "aac"
// encoder writes AAC-LC only: the HE-AAC modes come out as AAC-LC.
using System.Collections.Generic;

namespace FDKAAC
{
    public enum AACModes
    {
        AACModes_LC,
        AACModes_HEv1,
        AACModes_HEv2,
    }

    public enum TransportMux
    {
        /// <summary>Bare AAC frames.</summary>
        Raw,
        /// <summary>Each frame behind its own 7-byte ADTS header.</summary>
        ADTS,
    }

    public static class Common
    {
        /// <summary>
        /// MPEG-4 audio object type that the stream of each mode holds (mp4a.40.N in HLS CODECS).
        /// libavcodec writes AAC-LC (2) for every mode, so the HE modes map to 2 as well.
        /// </summary>
        public static readonly Dictionary<AACModes, int> AACAOTMap = new Dictionary<AACModes, int>
        {
            { AACModes.AACModes_LC, 2 },
            { AACModes.AACModes_HEv1, 2 },
            { AACModes.AACModes_HEv2, 2 },
        };
    }
}
