/*
 * ToByteArray writes the properties in field order into a BitWriter and uses WriteSpliceTime for
 * each splice_time. Every field group fills whole bytes, so the result has no partial byte. For
 * example, a cancel is 5 bytes, and an immediate program splice with no duration is 10 bytes: 5,
 * then 1 flag byte, then 4 bytes of program id and avail counts.
 */
using System;
using System.Collections.Generic;

namespace HLS.SCTE35
{
    /// <summary>
    /// splice_insert() (command type 5). A cancel carries only the event id; otherwise the
    /// splice time is written for a program splice that is not immediate, one component entry
    /// per component when ProgramSpliceFlag is off, and the break duration when DurationFlag is
    /// set.
    /// </summary>
    public class SpliceCommandInsert : SpliceCommand
    {
        public uint SpliceEventID { get; set; }
        public bool SpliceEventCancelIndicator { get; set; }
        public bool OutOfNetworkIndicator { get; set; }
        /// <summary>
        /// With the default true, a new instance writes one program-wide splice time and no
        /// component loop.
        /// </summary>
        public bool ProgramSpliceFlag { get; set; } = true;
        public bool DurationFlag { get; set; }
        public bool SpliceImmediateFlag { get; set; }
        public bool EventIdComplianceflag { get; set; }
        public SpliceTime SpliceTime { get; set; }
        public List<SpliceInsertComponent> Components { get; set; } = new List<SpliceInsertComponent>();
        public BreakDuration BreakDuration { get; set; }
        public ushort UniqueProgramID { get; set; }
        public byte AvailNum { get; set; }
        public byte AvailsExpected { get; set; }

        public override byte[] ToByteArray()
        {
            BitWriter w = new BitWriter();
            w.Write(SpliceEventID, 32);
            w.WriteFlag(SpliceEventCancelIndicator);
            // The cancel flag and these 7 reserved bits fill one byte.
            w.Reserved(7);
            if (!SpliceEventCancelIndicator)
            {
                w.WriteFlag(OutOfNetworkIndicator);
                w.WriteFlag(ProgramSpliceFlag);
                w.WriteFlag(DurationFlag);
                w.WriteFlag(SpliceImmediateFlag);
                w.WriteFlag(EventIdComplianceflag);
                // The five flags and 3 reserved bits make one byte.
                w.Reserved(3);
                if (ProgramSpliceFlag && !SpliceImmediateFlag)
                    WriteSpliceTime(w, SpliceTime);
                if (!ProgramSpliceFlag)
                {
                    // The component count takes one byte.
                    w.Write((ulong)Components.Count, 8);
                    foreach (SpliceInsertComponent component in Components)
                    {
                        // In immediate mode each entry is only its tag byte.
                        w.Write(component.Tag, 8);
                        if (!SpliceImmediateFlag)
                            WriteSpliceTime(w, component.SpliceTime);
                    }
                }
                if (DurationFlag)
                {
                    // Throws before anything from BreakDuration is written.
                    if (BreakDuration == null)
                        throw new InvalidOperationException("DurationFlag is set without a BreakDuration");
                    w.WriteBytes(BreakDuration.ToByteArray());
                }
                // These 4 bytes close every insert that is not a cancel.
                w.Write(UniqueProgramID, 16);
                w.Write(AvailNum, 8);
                w.Write(AvailsExpected, 8);
            }
            return w.Bytes.ToArray();
        }

        /// <summary>
        /// splice_time(): the flag, then 6 reserved bits and the 33-bit pts_time, or 7 reserved
        /// bits when no time is given.
        /// </summary>
        private static void WriteSpliceTime(BitWriter w, SpliceTime time)
        {
            // A null time is written the same way as one with the flag off.
            if (time != null && time.TimeSpecifiedFlag)
            {
                if (!time.PTSTime.HasValue)
                    throw new InvalidOperationException("TimeSpecifiedFlag is set without a PTSTime");
                w.WriteFlag(true);
                w.Reserved(6);
                // The mask keeps the low 33 bits. For example, a PTSTime of 2^33 + 5 writes 5.
                w.Write(time.PTSTime.Value & ((1UL << 33) - 1), 33);
            }
            else
            {
                w.WriteFlag(false);
                w.Reserved(7);
            }
        }
    }
}
