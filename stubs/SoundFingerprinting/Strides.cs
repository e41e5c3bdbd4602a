// Stand-in for SoundFingerprinting: samples skipped between query frames (nextStride) and before the first (firstStride).
namespace SoundFingerprinting.Strides
{
    public class StaticStride
    {
        public StaticStride(int nextStride, int firstStride)
        {
            NextStride = nextStride;
            FirstStride = firstStride;
        }

        public int NextStride { get; }
        public int FirstStride { get; }
    }
}
