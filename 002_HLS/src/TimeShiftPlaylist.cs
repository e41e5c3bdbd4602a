using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;

namespace HLS
{
    /// <summary>
    /// Builds a timeshift playlist from the archive index.
    /// The window is anchored at the wall clock minus the timeshift offset. Gaps between archived segments
    /// are filled with token asset slots ("silence"), each starting with a discontinuity.
    /// </summary>
    public static class TimeShiftPlaylist
    {
        // Segments requested from the archive after the target segment.
        public const int SegmentsAfterTarget = 4;

        /// <summary>Whole segments missing between content. A gap of at most half a segment fills nothing.</summary>
        public static int GapSlots(double gapSeconds, double segmentSeconds)
        {
            // A gap of at most half a segment is treated as jitter and fills nothing; a
            // non-positive segment length also yields zero.
            if (segmentSeconds <= 0 || gapSeconds <= segmentSeconds * 0.5)
            {
                return 0;
            }
            // Rounds to the nearest whole segment, with midpoints going to even: a 15 s gap with 6
            // s segments is 2.5, which gives 2 slots.
            return Math.Max(1, (int)Math.Round(gapSeconds / segmentSeconds));
        }

        private class Item
        {
            public SegmentMetadata Segment; // null for token-asset slots
            public long Sequence;           // media sequence of the item
            public long Discontinuity;        // discontinuity sequence of the item
            public bool DiscontinuityBefore;   // break before this item
            public DateTime WallStart;
            public double WallLength;
            public DateTime Pdt;              // #EXT-X-PROGRAM-DATE-TIME for the item
        }

        /// <param name="nowUtc">Wall clock anchor.</param>
        /// <param name="segmentSeconds">Generated segment duration.</param>
        /// <param name="targetDuration">EXT-X-TARGETDURATION seconds.</param>
        /// <param name="silenceAssetName">Asset file name for gap tokens (e.g. "silence_6.ts").</param>
        /// <param name="silenceAssetSeconds">The asset's duration in seconds (for #EXTINF).</param>
        /// <param name="baseUrl">Playlist URL prefix (e.g. "http://host/app/"), or empty for relative names.</param>
        /// <param name="nextSegmentIndex">Index the next generated segment will get; placeholder sequence
        /// numbers are derived from it when nothing is archived.</param>
        public static string Build(SegmentArchiveIndex archive,
            DateTime nowUtc,
            TimeSpan offset,
            int windowSize,
            double segmentSeconds,
            int targetDuration,
            string silenceAssetName,
            double silenceAssetSeconds,
            string baseUrl,
            long nextSegmentIndex)
        {
            baseUrl = baseUrl ?? "";
            if (segmentSeconds <= 0)
            {
                // Without a positive segment length no slot times can be derived, so there is no
                // playlist.
                return null;
            }

            if (silenceAssetSeconds <= 0)
            {
                // A non-positive asset duration falls back to the segment length for #EXTINF and
                // the start offset.
                silenceAssetSeconds = segmentSeconds;
            }

            if (windowSize < 1)
            {
                windowSize = 1;
            }

            // Floor the offset at three segments so the anchor never degenerates to the end of the archive,
            // even for a zero or tiny offset.
            TimeSpan minOffset = TimeSpan.FromSeconds(segmentSeconds * 3);
            if (offset < minOffset)
            {
                offset = minOffset;
            }

            DateTime targetLookup = nowUtc - offset;

            // Up to four segments go after the target and the rest before it. A window of 6 gives
            // 1 before and 4 after; a window of 3 gives 0 before and 2 after.
            int segmentsAfter = Math.Min(SegmentsAfterTarget, windowSize - 1);
            int segmentsBefore = windowSize - 1 - segmentsAfter;
            int targetPos;
            List<SegmentMetadata> realElements = archive.GetWindowAt(targetLookup, segmentsBefore, segmentsAfter, out targetPos);

            List<Item> items = new List<Item>();

            if (realElements.Count == 0)
            {
                // Nothing archived around the target. With an archive that has content there is nothing to
                // say yet; an empty archive gets a window of token assets only.
                if (archive.Last != null)
                {
                    // The archive has content but nothing near the target, so there is nothing to
                    // publish yet.
                    return null;
                }
                for (int i = 0; i < windowSize; ++i)
                {
                    DateTime wall = targetLookup.AddSeconds(i * segmentSeconds);
                    // Sequences end just below nextSegmentIndex and are clamped at zero. With next
                    // 10 and window 5 they are 5..9. Every slot after the first opens a new
                    // discontinuity.
                    items.Add(new Item
                    {
                        Sequence = Math.Max(0, nextSegmentIndex - windowSize + i),
                        Discontinuity = i,
                        DiscontinuityBefore = i > 0,
                        WallStart = wall,
                        WallLength = segmentSeconds,
                        Pdt = wall
                    });
                }
            }
            else
            {
                // Both bounds lie one segment beyond the requested window. With 1 before and 6 s
                // segments, the back bound is 12 s before the target.
                DateTime priorLookup = targetLookup.AddSeconds(-(segmentsBefore + 1) * segmentSeconds);
                DateTime afterLookup = targetLookup.AddSeconds((segmentsAfter + 1) * segmentSeconds);

                // Walk the window in order, filling each gap before a segment with token asset slots.
                bool pastWindow = false;

                for (int index = 0; index < realElements.Count; ++index)
                {
                    SegmentMetadata seg = realElements[index];
                    bool first = index == 0;

                    // Whole segments missing before this element. For the first element, the distance
                    // from the target also counts.
                    int gapSlots = seg.GapSlotsBefore;
                    if (first)
                    {
                        double behind = (seg.LookupUtc - targetLookup).TotalSeconds;
                        // Positive when the first segment starts after the target. A start 7 s
                        // later with 6 s segments needs ceil(7/6) = 2 slots.
                        int needed = behind > segmentSeconds * 0.5 ? (int)Math.Ceiling(behind / segmentSeconds) : 0;
                        gapSlots = Math.Max(gapSlots, needed);
                    }

                    // Gap slots never number below sequence zero.
                    gapSlots = (int)Math.Min((long)gapSlots, Math.Min(seg.ShiftedSequence, seg.DiscontinuitySequence));

                    for (int fill = 0; fill < gapSlots; ++fill)
                    {
                        // Counts down from gapSlots to 1, so slots are emitted oldest first,
                        // ending right before the segment.
                        int i = gapSlots - fill;
                        DateTime gapStart = seg.LookupUtc.AddSeconds(-i * segmentSeconds);
                        // Once a slot would start at or past the forward bound, the walk stops.
                        // The segment and every later one are dropped too.
                        if (gapStart >= afterLookup)
                        {
                            // The gap lies beyond the window: nothing further is emitted.
                            pastWindow = true;
                            break;
                        }

                        // A leading gap slot that ends before the back bound of the window is skipped.
                        if (items.Count == 0 && gapStart.AddSeconds(segmentSeconds) <= priorLookup)
                        {
                            continue;
                        }

                        items.Add(new Item
                        {
                            Sequence = seg.ShiftedSequence - i,
                            Discontinuity = seg.DiscontinuitySequence - i,
                            DiscontinuityBefore = true,
                            WallStart = gapStart,
                            WallLength = segmentSeconds,
                            Pdt = seg.CreatedAtUtc.AddSeconds(-i * segmentSeconds)
                        });
                    }

                    if (pastWindow)
                    {
                        break;
                    }

                    items.Add(new Item
                    {
                        Segment = seg,
                        Sequence = seg.ShiftedSequence,
                        Discontinuity = seg.DiscontinuitySequence,
                        DiscontinuityBefore = gapSlots > 0 || seg.Discontinuity,
                        WallStart = seg.LookupUtc,
                        WallLength = seg.SegmentLength,
                        Pdt = seg.CreatedAtUtc
                    });
                }

                // The first segment lies so far past the target that even its clamped gap slots
                // start beyond the window: nothing near the target to publish yet.
                if (items.Count == 0)
                {
                    return null;
                }

                // Trim leading items down to windowSize, keeping the item whose wall range holds the target.
                while (items.Count > windowSize)
                {
                    // Stops once the second item starts after the target, so the item holding the
                    // target stays first. The result may exceed windowSize.
                    if (items[1].WallStart > targetLookup)
                    {
                        break;
                    }
                    items.RemoveAt(0);
                }
            }

            // Token slots need a configured silence asset.
            bool needsSilence = items.Exists(i => i.Segment == null);
            if (needsSilence && string.IsNullOrEmpty(silenceAssetName))
            {
                HLSPackager.Logger?.Debug("[TimeShiftPlaylist] - gap needs silence but no silence asset is configured; returning null.");
                // Token slots cannot be referenced without an asset name, so no playlist is
                // returned.
                return null;
            }

            // Playback start: lengths of the items before the target plus the target's offset into its item.
            double startOffset = 0;
            foreach (Item item in items)
            {
                // Uses the advertised #EXTINF length, not the wall length. A 4 s asset in a 6 s
                // slot with the target 5 s in contributes only 4 s.
                double len = (item.Segment != null) ? item.Segment.SegmentLength : silenceAssetSeconds;
                if (targetLookup < item.WallStart)
                {
                    // A target before the first item leaves the offset at 0.
                    break; // Target lies before this item.
                }
                double into = (targetLookup - item.WallStart).TotalSeconds;
                if (into < item.WallLength)
                {
                    startOffset += Math.Min(into, len);
                    break;
                }
                startOffset += len;
            }

            // Build playlist.
            CultureInfo nfi = CultureInfo.InvariantCulture;
            StringBuilder sb = new StringBuilder();
            sb.Append("#EXTM3U\r\n");
            sb.Append("#EXT-X-VERSION:6\r\n");
            sb.Append("#EXT-X-TARGETDURATION:" + targetDuration.ToString(nfi) + "\r\n");
            // The header sequences come from the first item after trimming.
            sb.Append("#EXT-X-MEDIA-SEQUENCE:" + items[0].Sequence.ToString(nfi) + "\r\n");
            sb.Append("#EXT-X-DISCONTINUITY-SEQUENCE:" + items[0].Discontinuity.ToString(nfi) + "\r\n");
            sb.Append("#EXT-X-START:TIME-OFFSET=" + startOffset.ToString("F3", nfi) + ",PRECISE=YES\r\n");

            for (int i = 0; i < items.Count; ++i)
            {
                Item item = items[i];
                // The first item never gets the tag.
                if (i > 0 && item.DiscontinuityBefore)
                {
                    sb.Append("#EXT-X-DISCONTINUITY\r\n");
                }

                // The Z is written as a literal with no conversion, so Pdt must already be UTC.
                sb.Append("#EXT-X-PROGRAM-DATE-TIME:" + item.Pdt.ToString("yyyy-MM-ddTHH:mm:ss.fffZ", nfi) + "\r\n");

                if (item.Segment == null)
                {
                    sb.Append("#EXTINF:" + silenceAssetSeconds.ToString("F6", nfi) + ",silence\r\n");
                    // The query string makes each token slot's URI distinct while they share one
                    // asset file.
                    sb.Append(baseUrl + silenceAssetName + "?seq=" + item.Sequence.ToString(nfi) + "\r\n");
                }
                else
                {
                    if (item.Segment.ManifestStrings != null)
                    {
                        foreach (string m in item.Segment.ManifestStrings)
                        {
                            // Written verbatim, each on its own line, before the segment URI.
                            sb.Append(m + "\r\n");
                        }
                    }
                    sb.Append(baseUrl + item.Segment.SegmentName + "\r\n");
                }
            }

            return sb.ToString();
        }
    }
}
