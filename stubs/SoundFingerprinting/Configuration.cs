// Stand-in for SoundFingerprinting: settings of the realtime query.
using SoundFingerprinting.Data;
using SoundFingerprinting.Query;
using SoundFingerprinting.Strides;
using System;

namespace SoundFingerprinting.Configuration
{
    public class RealtimeQueryConfiguration
    {
        public TrackMatchLengthEntryFilter ResultEntryFilter { get; set; }
        public Action<ResultEntry> SuccessCallback { get; set; }
        public Action<Exception, Hashes> ErrorCallback { get; set; }
        public StaticStride Stride { get; set; } = new StaticStride(0, 0);
    }
}
