/*
 * Pairs a PortAudio device's index with its name and info record, as the device listing methods
 * fill them.
 */
using NAudio.Wave;
using PortAudioSharp;
using DeviceInfo = PortAudioSharp.DeviceInfo;

namespace PortAudioProvider
{
    public class DeviceItem
    {
        public DeviceInfo Device { get; set; }

        public int DeviceId { get; set; }
        public string DeviceName { get; set; }
        public DeviceItem() { }
    }
}
