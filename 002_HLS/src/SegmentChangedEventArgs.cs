/*
 * Carries a changed segment and the kind of change, such as added or removed.
 */
using System;
namespace HLS {
    public class SegmentChangedEventArgs : EventArgs {
        public ChangeType ChangeType { get; set; }
        public HLSSegment Segment { get; set; }
    }
}
