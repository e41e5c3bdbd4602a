using System;
using System.Collections.Generic;

namespace HLS.SCTE35
{
    /// <summary>
    /// A SCTE-35 splice_info_section (table_id 0xFC), unencrypted, with no descriptors. Encode
    /// writes the section with its section_length, splice_command_length and CRC-32/MPEG-2.
    /// </summary>
    public class SpliceInfoSection
    {
        public const byte TableId = 0xFC;

        /// <summary>2 bits; 3 = SAP type not specified.</summary>
        public byte SAPType { get; set; } = 3;

        /// <summary>33 bits, 90 kHz ticks added to every pts_time in the command.</summary>
        public ulong PTSAdjustment { get; set; }

        /// <summary>12 bits; 0xFFF = no tier.</summary>
        public ushort Tier { get; set; } = 0xFFF;

        /// <summary>Written as splice_command_type, e.g. 5 for splice_insert.</summary>
        public byte SpliceCommandType { get; set; }

        public SpliceCommand SpliceCommand { get; set; }

        /// <summary>Set by Seal or Encode.</summary>
        public int SectionLength { get; private set; }

        /// <summary>Set by Seal or Encode.</summary>
        public uint CRC32 { get; private set; }

        /// <summary>
        /// Works out the lengths and the CRC of the section as it now stands.
        /// </summary>
        public SpliceInfoSection Seal()
        {
            Encode();
            return this;
        }

        public byte[] Encode()
        {
            byte[] command = SpliceCommand != null ? SpliceCommand.ToByteArray() : new byte[0];

            BitWriter w = new BitWriter();
            w.Write(TableId, 8);
            w.Write(0, 1);                      // section_syntax_indicator
            w.Write(0, 1);                      // private_indicator
            w.Write(SAPType, 2);
            // section_length counts the bytes after it: 11 fixed bytes, the command, the
            // descriptor loop length and the CRC.
            SectionLength = 11 + command.Length + 2 + 4;
            w.Write((ulong)SectionLength, 12);
            w.Write(0, 8);                      // protocol_version
            w.Write(0, 1);                      // encrypted_packet
            w.Write(0, 6);                      // encryption_algorithm
            w.Write(PTSAdjustment, 33);
            w.Write(0, 8);                      // cw_index
            w.Write(Tier, 12);
            w.Write((ulong)command.Length, 12);
            w.Write(SpliceCommandType, 8);
            w.WriteBytes(command);
            w.Write(0, 16);                     // descriptor_loop_length
            CRC32 = Crc32Mpeg2(w.Bytes, 0, w.Bytes.Count);
            w.Write(CRC32, 32);
            return w.Bytes.ToArray();
        }

        public string EncodeToBase64()
        {
            return Convert.ToBase64String(Encode());
        }

        /// <summary>
        /// CRC-32/MPEG-2: polynomial 0x04C11DB7, initial value 0xFFFFFFFF, no reflection, no final
        /// xor. Run over a whole section including its CRC it gives 0.
        /// </summary>
        private static uint Crc32Mpeg2(IList<byte> data, int offset, int count)
        {
            uint crc = 0xFFFFFFFF;
            for (int i = offset; i < offset + count; i++)
            {
                crc ^= (uint)data[i] << 24;
                for (int bit = 0; bit < 8; bit++)
                    crc = (crc & 0x80000000) != 0 ? (crc << 1) ^ 0x04C11DB7 : crc << 1;
            }
            return crc;
        }
    }

    /// <summary>
    /// Writes fields most significant bit first.
    /// </summary>
    internal class BitWriter
    {
        public List<byte> Bytes { get; } = new List<byte>();
        private int bitCount;

        public void Write(ulong value, int bits)
        {
            for (int i = bits - 1; i >= 0; i--)
            {
                if (bitCount % 8 == 0)
                    Bytes.Add(0);
                if (((value >> i) & 1) != 0)
                    Bytes[Bytes.Count - 1] |= (byte)(0x80 >> (bitCount % 8));
                bitCount++;
            }
        }

        public void WriteFlag(bool value)
        {
            Write(value ? 1UL : 0UL, 1);
        }

        /// <summary>Reserved bits are written as 1s.</summary>
        public void Reserved(int bits)
        {
            Write(ulong.MaxValue, bits);
        }

        public void WriteBytes(byte[] data)
        {
            foreach (byte b in data)
                Write(b, 8);
        }
    }
}
