/*
 * Decodes a splice_info_section bit by bit, in SCTE 35 order, so tests can check each field the
 * packager wrote. FromHex and FromBase64 turn the text into bytes. The private constructor then
 * moves one bit cursor through the header, the splice_insert command and the descriptor loop. It
 * throws when the parsed command length differs from splice_command_length. Last, it runs
 * CRC-32/MPEG-2 over the whole buffer and records the result in CrcOk.
 */
using System;
using System.Globalization;

namespace CleanStream.Tests.HLSTests
{
    /// <summary>
    /// Reads back a splice_info_section holding a splice_insert, field by field as SCTE 35 lays
    /// it out, to check what the packager wrote.
    /// </summary>
    internal sealed class Scte35Reader
    {
        /// <summary>
        /// Only the program-splice layout of splice_insert is parsed here. With program_splice_flag
        /// clear, PtsTime stays 0.
        /// </summary>
        public int TableId, SapType, SectionLength, Tier, CommandLength, CommandType, DescriptorLoopLength;
        public ulong PtsAdjustment, PtsTime, BreakDuration;
        public uint EventId;
        public bool Cancel, OutOfNetwork, ProgramSplice, DurationFlag, Immediate, TimeSpecified, AutoReturn, CrcOk;
        public int UniqueProgramId, AvailNum, AvailsExpected, TotalLength;

        private readonly byte[] data;
        /// <summary>
        /// The bit cursor runs from the first bit of data. Bits advances it, and the skip calls
        /// move it past reserved fields.
        /// </summary>
        private int bit;

        public static Scte35Reader FromBase64(string s) => new Scte35Reader(Convert.FromBase64String(s));

        /// <summary>
        /// An optional "0x" prefix is dropped. Each pair of hex digits then becomes one byte.
        /// </summary>
        public static Scte35Reader FromHex(string s)
        {
            s = s.StartsWith("0x") ? s.Substring(2) : s;
            byte[] b = new byte[s.Length / 2];
            for (int i = 0; i < b.Length; i++)
                b[i] = byte.Parse(s.Substring(2 * i, 2), NumberStyles.HexNumber);
            return new Scte35Reader(b);
        }

        /// <summary>
        /// Reads n bits, most significant first, across byte boundaries. At bit 10, for example, it
        /// reads byte 1 under mask 1 &lt;&lt; 5.
        /// </summary>
        private ulong Bits(int n)
        {
            ulong v = 0;
            for (int i = 0; i < n; i++, bit++)
                v = (v << 1) | (uint)((data[bit / 8] >> (7 - bit % 8)) & 1);
            return v;
        }

        private Scte35Reader(byte[] d)
        {
            data = d;
            TotalLength = d.Length;
            TableId = (int)Bits(8);
            // Skips section_syntax_indicator and private_indicator.
            Bits(2);
            SapType = (int)Bits(2);
            SectionLength = (int)Bits(12);
            // Skips protocol_version (8 bits), encrypted_packet (1 bit) and encryption_algorithm
            // (6 bits).
            Bits(8 + 1 + 6);
            PtsAdjustment = Bits(33);
            // Skips cw_index.
            Bits(8);
            Tier = (int)Bits(12);
            CommandLength = (int)Bits(12);
            CommandType = (int)Bits(8);
            // Every field before splice_insert ends on a byte boundary, so bit / 8 is the byte
            // where the command begins.
            int commandStart = bit / 8;
            EventId = (uint)Bits(32);
            Cancel = Bits(1) == 1;
            Bits(7);
            if (!Cancel)
            {
                OutOfNetwork = Bits(1) == 1;
                ProgramSplice = Bits(1) == 1;
                DurationFlag = Bits(1) == 1;
                Immediate = Bits(1) == 1;
                // Skips the four bits that follow splice_immediate_flag.
                Bits(4);
                if (ProgramSplice && !Immediate)
                {
                    TimeSpecified = Bits(1) == 1;
                    if (TimeSpecified) { Bits(6); PtsTime = Bits(33); } else Bits(7);
                }
                if (DurationFlag)
                {
                    AutoReturn = Bits(1) == 1;
                    Bits(6);
                    BreakDuration = Bits(33);
                }
                UniqueProgramId = (int)Bits(16);
                AvailNum = (int)Bits(8);
                AvailsExpected = (int)Bits(8);
            }
            if (bit / 8 - commandStart != CommandLength)
                throw new FormatException("splice_command_length does not match the command");
            DescriptorLoopLength = (int)Bits(16);
            // Descriptors are skipped whole, by their loop length.
            bit += DescriptorLoopLength * 8;
            // MSB-first CRC with polynomial 0x04C11DB7, starting from all ones, with no bit
            // reflection and no final XOR.
            uint crc = 0xFFFFFFFF;
            for (int i = 0; i < d.Length; i++)
            {
                crc ^= (uint)d[i] << 24;
                for (int k = 0; k < 8; k++)
                    crc = (crc & 0x80000000) != 0 ? (crc << 1) ^ 0x04C11DB7 : crc << 1;
            }
            // Run over the section and its CRC_32, CRC-32/MPEG-2 leaves 0.
            CrcOk = crc == 0 && bit / 8 + 4 == d.Length;
        }
    }
}
