/*
 * Holds one HLS segment's timing, sequence and discontinuity values along with its ID3 tag and
 * audio bytes, and assembles the bytes that outputs upload.
 */
using System;
using System.Collections.Generic;
namespace HLS {
    public class HLSSegment {
        public int SegmentIndex { get; set; }
        public double SegmentLength { get; set; }
        public DateTime CreatedAtUtc { get; set; }
        public DateTime WallClockUtc { get; set; }
        public bool Discontinuity { get; set; }
        public int GapSlotsBefore { get; set; }
        public long DiscontinuitySequence { get; set; }
        public long SequenceShift { get; set; }
        public long LiveDiscontinuitySequence { get; set; }
        public ID3v2Tag ID3Tag { get; set; }
        public byte[] AudioPayload { get; set; }
        public int PayloadSize { get; set; }

        public List<string> AdditionalManifestStrings = new List<string>();

        /// <summary>
        /// Returns the tag bytes followed by the first PayloadSize bytes of AudioPayload. A 10-byte
        /// tag and PayloadSize 100 give a 110-byte array, with audio starting at offset 10.
        /// </summary>
        public byte[] GetBytes() {
            byte[] tagBytes = ID3Tag != null ? ID3Tag.GetBytes() : null;
            int size = tagBytes is null ? 0 : tagBytes.Length;
            byte[] segment = new byte[size + PayloadSize];
            if(size > 0) {
                Buffer.BlockCopy(tagBytes, 0, segment, 0, size);
            }
            Buffer.BlockCopy(AudioPayload, 0, segment, size, PayloadSize);
            return segment;
        }
    }
}
