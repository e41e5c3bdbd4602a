/*
 * Static bit helpers for a single byte, where bit 0 is the least significant bit.
 */
namespace HLS.SCTE35
{
    public class Helpers
    {
        public static int GetBit(byte b, int bitNumber)
        {
            // Returns 0 or 1, so GetBit(0x80, 7) is 1.
            return (b >> bitNumber & 1);
        }

        public static byte SetBit(byte b, int bitNumber, bool value)
        {
            if (value)
                return (byte)(b | (1 << bitNumber));
            else
                return (byte)(b & ~(1 << bitNumber));
        }
    }
}
