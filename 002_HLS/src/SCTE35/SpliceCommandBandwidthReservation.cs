/*
 * A splice command whose serialized form is an empty byte array.
 */
namespace HLS.SCTE35
{
    public class SpliceCommandBandwidthReservation : SpliceCommand
    {
        public override byte[] ToByteArray()
        {
            return new byte[0];
        }
    }
}
