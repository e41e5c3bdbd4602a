/*
 * Wraps the wave provider passed as playback stream user data, read by the output callback.
 */
using NAudio.Wave;

namespace PortAudioProvider
{
    public class OutputData
    {
        public IWaveProvider waveprovider;
        public OutputData(IWaveProvider waveprovider) {
            this.waveprovider = waveprovider;
        }
    }
}
