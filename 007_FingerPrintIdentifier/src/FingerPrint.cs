/*
 * Pairs a Guid with the audio hashes computed from a file, so that a live stream matching those
 * hashes can be reported under that Guid. Only GetFingerPrint fills Hashes; an instance made with
 * a constructor alone has none.
 */
using SoundFingerprinting;
using SoundFingerprinting.Audio;
using SoundFingerprinting.Builder;
using SoundFingerprinting.Command;
using SoundFingerprinting.Data;
using SoundFingerprinting.InMemory;
using System;
using System.Collections.Concurrent;
using System.Threading.Tasks;
using NAudio.Wave;
using SoundFingerprinting.Configuration;
using SoundFingerprinting.Query;
using SoundFingerprinting.Strides;

namespace FingerPrintIdentifier
{
    public class FingerPrint
    {
        private Guid guid;

        public Guid Guid => guid;
        internal Hashes Hashes { get; private set; }

        public FingerPrint(Guid guid)
        {
            this.guid = guid;
        }

        public FingerPrint()
        {
            guid = Guid.NewGuid();
        }

        public async static Task<FingerPrint> GetFingerPrint(string fileName, Guid guid)
        {
            var newFp = new FingerPrint(guid);
            // Decodes and hashes the file with the library's own audio service. The Guid is passed
            // through as given and is not derived from the audio.
            newFp.Hashes = await FingerprintCommandBuilder.Instance.BuildFingerprintCommand().From(fileName).UsingServices(new SoundFingerprintingAudioService()).Hash();
            return newFp;
        }
    }
}
