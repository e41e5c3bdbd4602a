/*
 * Plain holder pairing a component type byte with a PTS offset.
 */
namespace HLS.SCTE35
{
    public class SegmentationComponent
    {
        public byte ComponentType { get; set; } = 0;
        public ulong PtsOffset { get; set; } = 0;
    }
}
