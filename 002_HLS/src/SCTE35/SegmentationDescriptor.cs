/*
 * Declares an empty class with no fields or methods of its own.
 */
namespace HLS.SCTE35
{
    public class SegmentationDescriptor
    {
    }
}
