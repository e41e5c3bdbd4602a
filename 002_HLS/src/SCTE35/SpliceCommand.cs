/*
 * Abstract base for splice commands, each serializing itself through ToByteArray; the constants
 * are the SCTE-35 command type codes.
 */
namespace HLS.SCTE35
{
    public abstract class SpliceCommand
    {
        public const byte SpliceNullType = 0x00;
        public const byte SpliceScheduleType = 0x04;
        public const byte SpliceInsertType = 0x05;
        public const byte TimeSignalType = 0x06;
        public const byte BandwidthReservationType = 0x07;

        public abstract byte[] ToByteArray();
    }
}
