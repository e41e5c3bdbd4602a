/*
 * Holds an SCTE-35 break duration: an auto-return flag plus a 33-bit duration in 90 kHz ticks,
 * read from or packed into five bytes.
 */
namespace HLS.SCTE35
{
    public class BreakDuration
    {
        public bool AutoReturn { get; set; } = false;
        public ulong Duration { get; set; } = 0;

        public BreakDuration(byte[] rawData)
        {
            AutoReturn = (rawData[0] & 0x80) != 0;
            // Bit 0 of the first byte is bit 32 of the duration; the reserved bits between it and
            // the flag are ignored.
            Duration = ((ulong)(rawData[0] & 0x01) << 32) +
                        ((ulong)rawData[1] << 24) +
                        ((ulong)rawData[2] << 16) +
                        ((ulong)rawData[3] << 8) +
                        rawData[4];
        }

        public BreakDuration(ulong duration, bool autoReturn)
        {
            AutoReturn = autoReturn;
            Duration = duration;
        }

        /// <summary>
        /// At 90000 ticks per second, 2,700,000 ticks gives 30 seconds.
        /// </summary>
        public double DurationSeconds => Duration / 90000d;

        public byte[] ToByteArray()
        {
            var data = new byte[5];
            data[0] = (byte)(AutoReturn ? 0x80 : 0x00);
            data[0] |= (byte)((Duration >> 32) & 0x01);
            data[1] = (byte)((Duration >> 24) & 0xFF);
            data[2] = (byte)((Duration >> 16) & 0xFF);
            data[3] = (byte)((Duration >> 8) & 0xFF);
            data[4] = (byte)(Duration & 0xFF);
            return data;
        }
    }
}
