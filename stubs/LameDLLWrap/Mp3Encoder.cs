// Stand-in for LameDLLWrap's Mp3Encoder: the FDKAAC.IAudioEncoder that 002_HLS uses for MP3,
// encoding 16-bit PCM through LibMp3Lame, i.e. Debian's libmp3lame0.
using System;
using FDKAAC;
using NAudio.Wave;

namespace LameDLLWrap
{
    public class Mp3Encoder : IAudioEncoder
    {
        // Layer III kbit/s by bitrate index, for MPEG-1 and for MPEG-2/2.5.
        private static readonly int[] Mpeg1Kbps = { 0, 32, 40, 48, 56, 64, 80, 96, 112, 128, 160, 192, 224, 256, 320 };
        private static readonly int[] Mpeg2Kbps = { 0, 8, 16, 24, 32, 40, 48, 56, 64, 80, 96, 112, 128, 144, 160 };
        private static readonly int[] Mpeg1Rates = { 44100, 48000, 32000 };

        private readonly bool useVBR;
        private IWaveProvider source;
        private LibMp3Lame lame;
        private byte[] pcm;
        private short[] samples;
        private byte[] output;
        private int pcmFill;
        // MP3 that LAME has written and that is not yet returned, one frame per call.
        private byte[] pending;
        private int pendingLength;
        private bool flushed;

        public Mp3Encoder(int bitRate, bool useVBR)
        {
            BitRate = bitRate;
            this.useVBR = useVBR;
        }

        /// <summary>Bits per second (LAME is given kbit/s).</summary>
        public int BitRate { get; }
        public int FrameSize { get; private set; }

        public void Init(IWaveProvider source)
        {
            WaveFormat format = source.WaveFormat;
            if (format.Encoding != WaveFormatEncoding.Pcm || format.BitsPerSample != 16 || format.Channels < 1 || format.Channels > 2)
                throw new ArgumentException("Mp3Encoder takes 16-bit PCM with 1 or 2 channels", nameof(source));

            lame?.Dispose();
            this.source = source;
            lame = new LibMp3Lame
            {
                InputSampleRate = format.SampleRate,
                // The output keeps the input rate, so FrameSize counts input bytes per frame.
                OutputSampleRate = format.SampleRate,
                NumChannels = format.Channels,
                BitRate = BitRate / 1000,
                VBR = useVBR ? 4 : 0,
            };
            lame.InitParams();

            FrameSize = lame.FrameSize * format.BlockAlign;
            pcm = new byte[FrameSize];
            samples = new short[FrameSize / 2];
            // LAME's worst case for one call: 1.25 x samples + 7200 bytes.
            output = new byte[FrameSize / format.BlockAlign * 5 / 4 + 7200];
            pending = new byte[output.Length * 2];
            pcmFill = 0;
            pendingLength = 0;
            flushed = false;
        }

        public byte[] EncodeFrame(ref int produced, ref int consumed, bool flush)
        {
            produced = 0;
            consumed = 0;
            if (lame == null)
                throw new InvalidOperationException("Mp3Encoder used before Init");

            if (NextFrameLength() == 0 && !flushed)
            {
                consumed = source.Read(pcm, pcmFill, FrameSize - pcmFill);
                pcmFill += consumed;
                if (pcmFill == FrameSize || (flush && pcmFill > 0))
                {
                    Buffer.BlockCopy(pcm, 0, samples, 0, pcmFill);
                    Keep(lame.Write(samples, pcmFill / 2, output, output.Length, false));
                    pcmFill = 0;
                }
                else if (flush)
                {
                    Keep(lame.Flush(output, output.Length));
                    flushed = true;
                }
            }

            int length = NextFrameLength();
            // After the flush whatever is left goes out as it is.
            if (length == 0 && flushed)
                length = pendingLength;
            if (length == 0)
                return output;
            var frame = new byte[length];
            Buffer.BlockCopy(pending, 0, frame, 0, length);
            Buffer.BlockCopy(pending, length, pending, 0, pendingLength - length);
            pendingLength -= length;
            produced = length;
            return frame;
        }

        private void Keep(int length)
        {
            if (length < 0)
                throw new InvalidOperationException("LAME encoding failed with code " + length);
            if (pendingLength + length > pending.Length)
                Array.Resize(ref pending, (pendingLength + length) * 2);
            Buffer.BlockCopy(output, 0, pending, pendingLength, length);
            pendingLength += length;
        }

        // Length of the MP3 frame at the head of pending, from its header; 0 while it is not all
        // there yet.
        private int NextFrameLength()
        {
            if (pendingLength < 4 || pending[0] != 0xFF || (pending[1] & 0xE0) != 0xE0)
                return 0;
            int version = (pending[1] >> 3) & 3;        // 3: MPEG-1, 2: MPEG-2, 0: MPEG-2.5
            int bitrateIndex = pending[2] >> 4;
            int rateIndex = (pending[2] >> 2) & 3;
            int padding = (pending[2] >> 1) & 1;
            if (version == 1 || bitrateIndex == 0 || bitrateIndex == 15 || rateIndex == 3)
                return 0;
            int rate = Mpeg1Rates[rateIndex] >> (version == 3 ? 0 : version == 2 ? 1 : 2);
            int length = version == 3
                ? 144000 * Mpeg1Kbps[bitrateIndex] / rate + padding
                : 72000 * Mpeg2Kbps[bitrateIndex] / rate + padding;
            return length <= pendingLength ? length : 0;
        }

        public void Dispose()
        {
            lame?.Dispose();
            lame = null;
        }
    }
}
