/*
 * Reports one realtime match: the matched track's Guid and its result entry.
 */
using SoundFingerprinting.Query;
using System;

namespace FingerPrintIdentifier
{
    public class FingerPrintEventArgs : EventArgs
    {
        public Guid Guid { get; set; }

        public ResultEntry ResultEntry { get; set; }
    }
}
