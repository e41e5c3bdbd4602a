// Stand-in for SoundFingerprinting: entry points of the fingerprint and realtime query commands.
using SoundFingerprinting.Command;

namespace SoundFingerprinting.Builder
{
    public class FingerprintCommandBuilder
    {
        public static FingerprintCommandBuilder Instance { get; } = new FingerprintCommandBuilder();

        public FingerprintCommand BuildFingerprintCommand() => new FingerprintCommand();
    }

    public class QueryCommandBuilder
    {
        public static QueryCommandBuilder Instance { get; } = new QueryCommandBuilder();

        public RealtimeQueryCommand BuildRealtimeQueryCommand() => new RealtimeQueryCommand();
    }
}
