// Stand-in for SoundFingerprinting: a match found by the realtime query, and the filter on its length.
using SoundFingerprinting.Data;

namespace SoundFingerprinting.Query
{
    public class ResultEntry
    {
        public ResultEntry(TrackInfo track, double queryMatchStartsAt, double trackMatchStartsAt, double matchLength)
        {
            Track = track;
            QueryMatchStartsAt = queryMatchStartsAt;
            TrackMatchStartsAt = trackMatchStartsAt;
            MatchLength = matchLength;
        }

        public TrackInfo Track { get; }

        /// <summary>Seconds from the start of the query stream.</summary>
        public double QueryMatchStartsAt { get; }

        /// <summary>Seconds from the start of the track.</summary>
        public double TrackMatchStartsAt { get; }

        /// <summary>Seconds of query audio that matched the track.</summary>
        public double MatchLength { get; }
    }

    public class TrackMatchLengthEntryFilter
    {
        private readonly double seconds;

        public TrackMatchLengthEntryFilter(double seconds)
        {
            this.seconds = seconds;
        }

        public bool Pass(ResultEntry entry) => entry.MatchLength >= seconds;
    }
}
