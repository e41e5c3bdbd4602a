/*
 * Serializes a whole ID3v2 tag. It writes a 10-byte header (a three-byte marker, the major and
 * minor version bytes, a flags byte, and the synchsafe size of all frames), followed by each
 * frame's bytes in list order. Version defaults to 4.0. The synchsafe encoder here also sizes
 * individual frames in ID3Frame.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace HLS
{
    public class ID3v2Tag 
    {
        public Version Version { get; set; } = new Version(4, 0);

        public ID3HeaderFlags Flags { get; set; }

        public List<ID3Frame> Frames { get; set; } = new List<ID3Frame>();

        private static byte[] id3bytes = new byte[] { 0x49, 0x44, 0x33 };

        /// <summary>
        /// Synchsafe form stores seven bits per byte, big-endian, with every high bit clear, so 28
        /// bits fit and the limit is 2^28. For example, 200 (128 + 72) becomes 00 00 01 48.
        /// </summary>
        internal static byte[] GetSynchSafeIntBytes(int x)
        {
            if (x >= 268435456)
            {
                throw new ArgumentOutOfRangeException("Integer must be less than 268,435,456");
            }

            byte[] bytes = { 0, 0, 0, (byte)(x & 0x7f) };
            bytes[2] = (byte)((x >> 7) & 0x7f);
            bytes[1] = (byte)((x >> 14) & 0x7f);
            bytes[0] = (byte)((x >> 21) & 0x7f);
            return bytes;
        }

        internal byte[] GetBytes()
        {
            int payloadLength = 0;
            // Frames are serialized once into this array, so the header size and the copied bytes
            // come from the same arrays.
            byte[][] frames = new byte[Frames.Count][];
            for (int i = 0; i < Frames.Count; i++)
            {
                frames[i] = Frames[i].GetBytes();
                payloadLength += frames[i].Length;
            }
            byte[] header = new byte[10];
            System.Buffer.BlockCopy(id3bytes, 0, header, 0, 3);
            System.Buffer.BlockCopy(Version.GetBytes(), 0, header, 3, 2);
            header[5] = (byte)Flags;
            // The size counts frame bytes only, not the 10-byte header.
            System.Buffer.BlockCopy(GetSynchSafeIntBytes(payloadLength), 0, header, 6, 4);

            byte[] output = new byte[10 + payloadLength];
            int offset = 0;
            System.Buffer.BlockCopy(header, 0, output, 0, 10);
            offset += 10;
            for (int i = 0; i < frames.Length; i++) {
                System.Buffer.BlockCopy(frames[i], 0, output, offset, frames[i].Length);
                offset += frames[i].Length;
            }
            return output;
        }
    }

    public class Version
    {
        public int Major { get; set; }
        public int Minor { get; set; }

        public Version(int Major, int Minor)
        {
            this.Major = Major;
            this.Minor = Minor;
        }

        internal Array GetBytes()
        {
            // Each part is truncated to its low byte.
            return new byte[] { (byte)Major, (byte)Minor };
        }
    }
}
