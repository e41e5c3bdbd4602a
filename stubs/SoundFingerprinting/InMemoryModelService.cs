// Stand-in for SoundFingerprinting: the reference set, with each sub-fingerprint indexed under its
// four bytes so that a query frame finds the frames it may match by lookup.
using SoundFingerprinting.Data;
using System.Collections.Generic;

namespace SoundFingerprinting.InMemory
{
    public class InMemoryModelService
    {
        /// <summary>Most differing bits for a query frame to match a reference frame.</summary>
        internal const int MaxBitErrors = 8;

        private readonly object sync = new object();
        private readonly Dictionary<string, (TrackInfo Track, Hashes Hashes)> tracks = new Dictionary<string, (TrackInfo, Hashes)>();
        private readonly Dictionary<int, List<(string Id, int Index)>> index = new Dictionary<int, List<(string, int)>>();

        public void Insert(TrackInfo track, Hashes hashes)
        {
            lock (sync)
            {
                DeleteTrack(track.Id);
                tracks[track.Id] = (track, hashes);
                for (int i = 0; i < hashes.Count; i++)
                    foreach (var key in Keys(hashes.Values[i]))
                    {
                        if (!index.TryGetValue(key, out var list))
                            index[key] = list = new List<(string, int)>();
                        list.Add((track.Id, i));
                    }
            }
        }

        public void DeleteTrack(string trackId)
        {
            lock (sync)
            {
                if (!tracks.TryGetValue(trackId, out var entry))
                    return;
                tracks.Remove(trackId);
                foreach (var value in entry.Hashes.Values)
                    foreach (var key in Keys(value))
                        index[key].RemoveAll(e => e.Id == trackId);
            }
        }

        internal bool Contains(string trackId)
        {
            lock (sync)
                return tracks.ContainsKey(trackId);
        }

        /// <summary>Reference frames within MaxBitErrors of a query sub-fingerprint: track and frame position.</summary>
        internal List<(TrackInfo Track, long Position)> Match(uint value)
        {
            var found = new List<(TrackInfo, long)>();
            var seen = new HashSet<(string, int)>();
            lock (sync)
                foreach (var key in Keys(value))
                    if (index.TryGetValue(key, out var list))
                        foreach (var e in list)
                        {
                            var entry = tracks[e.Id];
                            if (seen.Add(e) && SubFingerprinter.Distance(value, entry.Hashes.Values[e.Index]) <= MaxBitErrors)
                                found.Add((entry.Track, entry.Hashes.Positions[e.Index]));
                        }
            return found;
        }

        /// <summary>
        /// SoundFingerprinting's own service buckets min-hashed fingerprints in LSH tables. Here
        /// each byte of the value is a key tagged with its byte number, so 0x11223344 gives 0x044,
        /// 0x133, 0x222 and 0x311, and Match compares only reference frames that share a whole byte
        /// with the query.
        /// </summary>
        private static IEnumerable<int> Keys(uint value)
        {
            for (int table = 0; table < 4; table++)
                yield return (table << 8) | (int)((value >> (8 * table)) & 0xFF);
        }
    }
}
