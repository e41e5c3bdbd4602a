using NAudio.Wave;

namespace CleanStreamPrototypes
{
    /// <summary>
    /// An audio input unit as the Lua engine and the packagers see it.
    /// </summary>
    public interface IAudioDevice
    {
        int Id { get; }
        string Name { get; }
        /// <summary>
        /// Latency of the audio processor, in samples.
        /// </summary>
        int GetProcessorLatency();
        void AddSamples(byte[] buffer, int count);
        /// <summary>
        /// Null until the unit's audio chain exists.
        /// </summary>
        IWaveProvider GetOutput();
        void UpdateAxiaPorts();
        void DeleteGPOPort(int port);
    }
}
