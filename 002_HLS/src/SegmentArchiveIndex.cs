using System;
using System.Collections.Generic;
using System.Threading;

namespace HLS
{
    /// <summary>
    /// A JSON-serializable record of one archived segment. The properties marked JsonIgnore are
    /// derived and are not persisted.
    /// </summary>
    public class SegmentMetadata
    {
        public int SegmentIndex { get; set; }
        public double SegmentLength { get; set; }
        public DateTime CreatedAtUtc { get; set; }
        public DateTime WallClockUtc { get; set; }
        public bool Discontinuity { get; set; }
        public int GapSlotsBefore { get; set; }
        public long DiscontinuitySequence { get; set; }
        public long SequenceShift { get; set; }
        public string SegmentName { get; set; }

        /// <summary>
        /// Additional manifest strings carried by the segment.
        /// </summary>
        public List<string> ManifestStrings { get; set; }

        [Newtonsoft.Json.JsonIgnore]
        public DateTime LookupUtc => WallClockUtc != default ? WallClockUtc : CreatedAtUtc;

        [Newtonsoft.Json.JsonIgnore]
        public DateTime LookupEndUtc => LookupUtc.AddSeconds(SegmentLength);

        [Newtonsoft.Json.JsonIgnore]
        public long ShiftedSequence => SegmentIndex + SequenceShift;

        public SegmentMetadata() { }

        public SegmentMetadata(
            HLSSegment segment,
            string segmentName)
        {
            SegmentIndex = segment.SegmentIndex;
            SegmentLength = segment.SegmentLength;
            CreatedAtUtc = segment.CreatedAtUtc;
            WallClockUtc = segment.WallClockUtc;
            Discontinuity = segment.Discontinuity;
            GapSlotsBefore = segment.GapSlotsBefore;
            DiscontinuitySequence = segment.DiscontinuitySequence;
            SequenceShift = segment.SequenceShift;
            SegmentName = segmentName;
            // Copies the list, so later changes to the segment's strings don't reach the archive.
            // A null list throws.
            ManifestStrings = new List<string>(segment.AdditionalManifestStrings);
        }
    }

    public class SegmentExpiredEventArgs : EventArgs
    {
        public string SegmentName { get; set; }
        public int SegmentIndex { get; set; }
    }

    /// <summary>
    /// A time-ordered archive of segment metadata kept under a reader-writer lock. Binary search
    /// depends on LookupUtc never decreasing from one entry to the next.
    /// </summary>
    public class SegmentArchiveIndex : IDisposable
    {
        private readonly LinkedList<SegmentMetadata> _segments = new LinkedList<SegmentMetadata>();
        private readonly ReaderWriterLockSlim _lock = new ReaderWriterLockSlim();

        public event EventHandler<SegmentExpiredEventArgs> SegmentExpired;

        /// <summary>
        /// How long segments should be retained before being considered expired.
        /// Default is 24 hours.
        /// </summary>
        public TimeSpan RetentionDuration { get; set; } = TimeSpan.FromHours(24);

        /// <summary>
        /// Number of segments in the archive index
        /// </summary>
        public int Count
        {
            get
            {
                _lock.EnterReadLock();
                try { return _segments.Count; }
                finally { _lock.ExitReadLock(); }
            }
        }

        /// <summary>
        /// Earliest timestamp stored
        /// </summary>
        public DateTime? EarliestTimestamp
        {
            get
            {
                _lock.EnterReadLock();
                try { return _segments.First?.Value.LookupUtc; }
                finally { _lock.ExitReadLock(); }
            }
        }

        /// <summary>
        /// Add a segment with timestamp.
        /// </summary>
        public void Add(SegmentMetadata metadata)
        {
            _lock.EnterWriteLock();
            try
            {
                // Out-of-order times are clamped to the previous entry's value. This mutates the
                // caller's object, and a clamped segment can overlap its predecessor.
                if (_segments.Last != null && metadata.CreatedAtUtc < _segments.Last.Value.CreatedAtUtc)
                {
                    // Keep the local creation order monotonic while preserving the interval starts.
                    metadata.CreatedAtUtc = _segments.Last.Value.CreatedAtUtc;
                }

                // Without a wall-clock time the creation time is the lookup time, so it must not
                // fall before the previous LookupUtc either.
                if (_segments.Last != null && metadata.WallClockUtc == default && metadata.CreatedAtUtc < _segments.Last.Value.LookupUtc)
                {
                    metadata.CreatedAtUtc = _segments.Last.Value.LookupUtc;
                }

                // The check compares against the previous LookupUtc rather than its WallClockUtc,
                // because that is the value the search orders by.
                if (_segments.Last != null && metadata.WallClockUtc != default && metadata.WallClockUtc < _segments.Last.Value.LookupUtc)
                {
                    // Keep the wall-clock lookup times monotonic.
                    metadata.WallClockUtc = _segments.Last.Value.LookupUtc;
                }

                _segments.AddLast(metadata);
                // Pruning runs only on Add, so a quiet archive keeps expired entries.
                // SegmentExpired handlers run while the write lock is held, so they must not call
                // back into this index.
                PruneExpired();
            }
            finally
            {
                _lock.ExitWriteLock();
            }
        }

        /// <summary>
        /// Restore segment metadata from a previous run.
        /// Intended to be called before live segments are added.
        /// </summary>
        public void Restore(IEnumerable<SegmentMetadata> entries)
        {
            if (entries == null)
            {
                return;
            }

            _lock.EnterWriteLock();
            try
            {
                foreach (SegmentMetadata entry in entries)
                {
                    if (entry == null)
                    {
                        continue;
                    }

                    // An entry earlier than the last accepted one is dropped silently rather than
                    // clamped, which keeps the order sorted. Restore doesn't prune and raises no
                    // events.
                    if (_segments.Last == null || entry.LookupUtc >= _segments.Last.Value.LookupUtc)
                    {
                        _segments.AddLast(entry);
                    }
                }
            }
            finally
            {
                _lock.ExitWriteLock();
            }
        }

        /// <summary>
        /// Remove segments older than retention duration and raise events.
        /// </summary>
        private void PruneExpired()
        {
            DateTime cutoffUtc = DateTime.UtcNow - RetentionDuration;
            // Only the front is checked, which relies on the order being sorted.
            while (_segments.First != null && _segments.First.Value.LookupUtc < cutoffUtc)
            {
                SegmentMetadata expired = _segments.First.Value;
                _segments.RemoveFirst();
                SegmentExpired?.Invoke(this, new SegmentExpiredEventArgs
                {
                    SegmentName = expired.SegmentName,
                    SegmentIndex = expired.SegmentIndex
                });
            }
        }

        /// <summary>
        /// Get segments starting at the segment that covers or follows a given timestamp.
        /// </summary>
        public List<SegmentMetadata> GetSegmentsAt(TimeSpan offset, int count, out double subSegmentOffset)
        {
            subSegmentOffset = 0;
            _lock.EnterReadLock();
            try
            {
                // The offset is measured back from now; for example, an offset of 30 s targets the
                // segment playing 30 s ago.
                DateTime targetTime = DateTime.UtcNow - offset;
                List<SegmentMetadata> result = new List<SegmentMetadata>(count);

                // Copy to list for binary search
                List<SegmentMetadata> segments = new List<SegmentMetadata>(_segments);
                if (segments.Count == 0)
                {
                    return result;
                }

                // Binary search for insertion position
                int insertPos = BinarySearchByTime(segments, targetTime);

                if (insertPos >= segments.Count)
                {
                    return result; // No segments for this time
                }

                // Calculate sub-segment offset
                DateTime segStart = segments[insertPos].LookupUtc;
                subSegmentOffset = (targetTime - segStart).TotalSeconds;
                // The target falls before the first segment, or in a gap before this segment
                // starts, so playback starts at the segment's beginning.
                if (subSegmentOffset < 0)
                {
                    subSegmentOffset = 0;
                }

                // The search already guarantees targetTime < start + length, so this branch only
                // catches rounding edges.
                if (subSegmentOffset > segments[insertPos].SegmentLength)
                {
                    // Target falls in a segment gap - start at the beginning of the segment
                    subSegmentOffset = 0;
                }

                // Collect forward from insertion position
                for (int i = insertPos; i < segments.Count && result.Count < count; i++)
                {
                    result.Add(segments[i]);
                }

                return result;
            }
            finally
            {
                _lock.ExitReadLock();
            }
        }

        /// <summary>
        /// Returns the most-recently archived segment, or null if the archive is empty.
        /// </summary>
        public SegmentMetadata Last
        {
            get
            {
                _lock.EnterReadLock();
                try { return _segments.Last?.Value; }
                finally { _lock.ExitReadLock(); }
            }
        }

        // Convenience overload for callers that don't need the sub-segment offset.
        public List<SegmentMetadata> GetSegmentsAt(TimeSpan offset, int count)
            => GetSegmentsAt(offset, count, out _);

        public List<SegmentMetadata> GetAll()
        {
            _lock.EnterReadLock();
            try { return new List<SegmentMetadata>(_segments); }
            finally { _lock.ExitReadLock(); }
        }

        /// <summary>
        /// Returns up to 'before' segments ahead of the match and 'after' segments following it.
        /// targetPos is the match's index within the result, or -1 when nothing matches. Negative
        /// counts are treated as zero.
        /// </summary>
        public List<SegmentMetadata> GetWindowAt(DateTime targetUtc, int before, int after, out int targetPos)
        {
            targetPos = -1;
            _lock.EnterReadLock();
            try
            {
                List<SegmentMetadata> segments = new List<SegmentMetadata>(_segments);
                List<SegmentMetadata> result = new List<SegmentMetadata>();
                if (segments.Count == 0) return result;

                int insertPos = BinarySearchByTime(segments, targetUtc);
                if (insertPos >= segments.Count) return result;

                // For example, insertPos 2 with before 5 and after 1 gives indexes 0 through 3,
                // with targetPos 2.
                int windowStart = Math.Max(0, insertPos - Math.Max(0, before));
                int windowEnd = Math.Min(segments.Count - 1, insertPos + Math.Max(0, after));

                for (int i = windowStart; i <= windowEnd; i++)
                    result.Add(segments[i]);

                targetPos = insertPos - windowStart;
                return result;
            }
            finally
            {
                _lock.ExitReadLock();
            }
        }

        /// <summary>
        /// Binary search to find insertion position for target time.
        /// Returns first index where LookupEndUtc (= LookupUtc + segDuration) > targetTime,
        /// i.e. the segment that contains or is immediately after the target time.
        /// </summary>
        private int BinarySearchByTime(List<SegmentMetadata> segments, DateTime targetTime)
        {
            int left = 0, right = segments.Count;
            while (left < right)
            {
                int mid = left + (right - left) / 2;
                // The end is exclusive, so a target exactly at a segment's end moves on to the
                // next segment.
                if (segments[mid].LookupEndUtc <= targetTime)
                    left = mid + 1;
                else
                    right = mid;
            }
            return left;
        }

        /// <summary>
        /// Raises no SegmentExpired events for the removed entries.
        /// </summary>
        public void Clear()
        {
            _lock.EnterWriteLock();
            try { _segments.Clear(); }
            finally { _lock.ExitWriteLock(); }
        }

        private bool _disposed;

        /// <summary>
        /// The lock is disposed, so any later use of the index throws ObjectDisposedException.
        /// </summary>
        public void Dispose()
        {
            if (_disposed)
            {
                return;
            }

            _disposed = true;
            _lock.Dispose();
        }
    }
}
