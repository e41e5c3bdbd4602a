using NAudio.Wave;

namespace CleanStreamPrototypes
{
    /// <summary>
    /// One encoding of a packager: reads PCM from the provider given to Init.
    /// </summary>
    public interface IEncoder
    {
        int Id { get; set; }
        string Name { get; }
        bool Enabled { get; }
        void Init(IWaveProvider waveProvider);
        /// <summary>
        /// Encodes up to ByteCount bytes of the input.
        /// </summary>
        void EncodeBytes(int ByteCount);
    }
}
