/*
 * Serializes ID3v2 frames. The base class writes a 10-byte header (a four-character ID, the
 * synchsafe payload size, and the status and format flag bytes) followed by the payload.
 * PRIVID3Frame derives its payload from an owner string and private data. HLSPRIVID3Frame supplies
 * both, carrying an HLS transport-stream timestamp in 90 kHz ticks. Subclass payloads are rebuilt
 * on every property read and never stored.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace HLS
{
    public class ID3Frame
    {
        public virtual string ID { get; set; }

        public virtual ID3StatusFlags ID3StatusFlags { get; set; }

        public virtual ID3FormatFlags ID3FormatFlags { get; set; }
        public virtual byte[] FramePayload { get; set; }

        public byte[] GetBytes()
        {
            // Each FramePayload read in a PRIV subclass builds a new array. The three reads here
            // agree because the getter depends only on the current properties.
            byte[] output = new byte[10 + FramePayload.Length];
            // Exactly four ID bytes are copied: a longer ID is cut to four, and a shorter one
            // makes BlockCopy throw.
            System.Buffer.BlockCopy(ASCIIEncoding.ASCII.GetBytes(ID), 0, output, 0, 4);
            System.Buffer.BlockCopy(ID3v2Tag.GetSynchSafeIntBytes(FramePayload.Length), 0, output, 4, 4);
            output[8] = (byte)ID3StatusFlags;
            output[9] = (byte)ID3FormatFlags;
            System.Buffer.BlockCopy(FramePayload, 0, output, 10, FramePayload.Length);
            return output;
        }
    }

    public class PRIVID3Frame : ID3Frame
    {
        public override string ID => "PRIV";

        public override ID3StatusFlags ID3StatusFlags { get; set; }

        public override ID3FormatFlags ID3FormatFlags { get; set; }

        public virtual string OwnerIdentifier { get; set; }

        public virtual byte[] PrivateData { get; set; }

        public override byte[] FramePayload 
        { 
            get {
                // The owner string ends with a zero byte. The HLS owner's 44 characters become 45
                // bytes, and with 8 bytes of private data that gives a 53-byte payload and a
                // 63-byte frame.
                byte[] ownerIdentifier = Encoding.ASCII.GetBytes(OwnerIdentifier + '\0');
                byte[] payload = new byte[ownerIdentifier.Length + PrivateData.Length];
                ownerIdentifier.CopyTo(payload,0);
                PrivateData.CopyTo(payload, ownerIdentifier.Length);
                return payload;
            } 
        }
    }

    public class HLSPRIVID3Frame : PRIVID3Frame
    {
        /// <summary>
        /// 95443.7176888889 s at 90,000 ticks per second is about 8,589,934,592 = 2^33 ticks, the
        /// range of a 33-bit counter.
        /// </summary>
        public static readonly TimeSpan MaxTimestamp = TimeSpan.FromSeconds(95443.7176888889);
        private TimeSpan timespan;

        public override string ID => "PRIV";

        public override ID3StatusFlags ID3StatusFlags { get; set; }

        public override ID3FormatFlags ID3FormatFlags { get; set; }

        public override string OwnerIdentifier => "com.apple.streaming.transportStreamTimestamp";

        public override byte[] PrivateData { 
            get {
                // Milliseconds times 90 gives 90 kHz ticks, rounded to the nearest tick: 10 s
                // becomes 900,000.
                long timestamp = (long)Math.Round(timespan.TotalMilliseconds * 90);

                byte[] bytes = new byte[8];
                // The value is written big-endian. Bytes 3 to 7 carry the low 40 bits, and bytes 0
                // to 2 stay zero.
                bytes[7] = (byte)(timestamp);
                bytes[6] = (byte)(timestamp >> 8);
                bytes[5] = (byte)(timestamp >> 16);
                bytes[4] = (byte)(timestamp >> 24);
                bytes[3] = (byte)(timestamp >> 32);
                return bytes;
            } 
        }

        public TimeSpan TimeStamp { 
            get {
                return timespan;
            } 
            set {
                // Only values above MaxTimestamp are rejected; a value equal to it is accepted.
                if (value > MaxTimestamp)
                {
                    throw new ArgumentOutOfRangeException("Timestamp can not exceed 95443.71769s");
                }
                timespan = value;
                
            } 
        }
    }
}
