/*
 * Empty object handed to the recording stream as its user data.
 */
namespace PortAudioProvider
{
    public class InputData
    {
        public InputData()
        { }
    }
}
