// Stand-in for SoundFingerprinting: a track's sub-fingerprints and its description.
namespace SoundFingerprinting.Data
{
    public class Hashes
    {
        internal Hashes(uint[] values, long[] positions)
        {
            Values = values;
            Positions = positions;
        }

        /// <summary>32-bit sub-fingerprints, one per non-silent frame.</summary>
        internal uint[] Values { get; }

        /// <summary>Start of each frame, in samples at 5512 Hz from the start of the audio.</summary>
        internal long[] Positions { get; }

        public int Count => Values.Length;
    }

    public class TrackInfo
    {
        public TrackInfo(string id, string title, string artist)
        {
            Id = id;
            Title = title;
            Artist = artist;
        }

        public string Id { get; }
        public string Title { get; }
        public string Artist { get; }
    }
}
