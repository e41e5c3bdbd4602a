// Stand-in for FDKAAC's AacEncoder: encodes 16-bit PCM to AAC, handing the work on to the native
// "aac" encoder of Debian's libavcodec. That encoder writes AAC-LC only, so the HE-AAC modes
// (AACModes_HEv1, AACModes_HEv2) come out as AAC-LC; useVBR is not used by it either (it encodes
// at the given bitrate). The ADTS header around each raw frame is written here.
using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;
using NAudio.Wave;

namespace FDKAAC
{
    public class AacEncoder : IAudioEncoder
    {
        // ADTS sampling_frequency_index is the position of the rate in this table.
        private static readonly int[] AdtsSampleRates = { 96000, 88200, 64000, 48000, 44100, 32000, 24000, 22050, 16000, 12000, 11025, 8000, 7350 };

        private IWaveProvider source;
        private IntPtr context, frame, packet;
        private byte[] pcm;
        private int pcmFill;
        private long samplesSent;
        private int rateIndex, channels;
        private bool draining, drained;
        private readonly Queue<byte[]> ready = new Queue<byte[]>();

        public AacEncoder(AACModes mode, int bitRate, bool useVBR)
        {
            Mode = mode;
            BitRate = bitRate;
        }

        public AACModes Mode { get; }
        public TransportMux TransportMux { get; set; } = TransportMux.Raw;
        public int BitRate { get; }
        public int FrameSize { get; private set; }

        public void Init(IWaveProvider source)
        {
            WaveFormat format = source.WaveFormat;
            if (format.Encoding != WaveFormatEncoding.Pcm || format.BitsPerSample != 16 || format.Channels < 1 || format.Channels > 2)
                throw new ArgumentException("AacEncoder takes 16-bit PCM with 1 or 2 channels", nameof(source));
            rateIndex = Array.IndexOf(AdtsSampleRates, format.SampleRate);
            if (rateIndex < 0)
                throw new ArgumentException("AAC has no sampling frequency index for " + format.SampleRate + " Hz", nameof(source));
            // Unlike FDKAAC's encoder, which does not run on FFmpeg, this stub's Init throws
            // NotSupportedException unless the loaded libavutil is major 57 at minor 24 or later,
            // because the field offsets in Native and the frame's ch_layout hold only for that
            // range.
            uint version = Native.avutil_version();
            if (version >> 16 != 57 || ((version >> 8) & 0xFF) < 24)
                throw new NotSupportedException("libavutil 57.24 or later of major 57 is needed, found " + (version >> 16) + "." + ((version >> 8) & 0xFF));

            Release();
            this.source = source;
            channels = format.Channels;
            try
            {
                IntPtr codec = Native.avcodec_find_encoder_by_name("aac");
                if (codec == IntPtr.Zero)
                    throw new InvalidOperationException("libavcodec has no aac encoder");
                context = Native.avcodec_alloc_context3(codec);
                Native.Check(Native.av_opt_set_int(context, "b", BitRate, 0), "setting the bitrate");
                Native.Check(Native.av_opt_set_int(context, "ar", format.SampleRate, 0), "setting the sample rate");
                // sample_fmt has no option: it is written beside sample_rate, once "ar" is seen there.
                if (Marshal.ReadInt32(context, Native.ContextSampleRate) != format.SampleRate)
                    throw new NotSupportedException("libavcodec's AVCodecContext is laid out otherwise than FFmpeg 5.1's");
                Marshal.WriteInt32(context, Native.ContextSampleFmt, Native.AV_SAMPLE_FMT_FLTP);
                Native.Check(Native.av_opt_set(context, "ch_layout", channels == 1 ? "mono" : "stereo", 0), "setting the channel layout");
                Native.Check(Native.avcodec_open2(context, codec, IntPtr.Zero), "avcodec_open2");
                Native.Check(Native.av_opt_get_int(context, "frame_size", 0, out long frameSamples), "reading the frame size");

                frame = Native.av_frame_alloc();
                Marshal.WriteInt32(frame, Native.FrameNbSamples, (int)frameSamples);
                Marshal.WriteInt32(frame, Native.FrameFormat, Native.AV_SAMPLE_FMT_FLTP);
                Native.av_channel_layout_default(frame + Native.FrameChLayout, channels);
                Native.Check(Native.av_frame_get_buffer(frame, 0), "av_frame_get_buffer");
                packet = Native.av_packet_alloc();

                FrameSize = (int)frameSamples * format.BlockAlign;
                pcm = new byte[FrameSize];
            }
            catch
            {
                Release();
                throw;
            }
        }

        public byte[] EncodeFrame(ref int produced, ref int consumed, bool flush)
        {
            produced = 0;
            consumed = 0;
            if (context == IntPtr.Zero)
                throw new InvalidOperationException("AacEncoder used before Init");

            if (ready.Count == 0 && !drained)
            {
                if (!draining)
                {
                    consumed = source.Read(pcm, pcmFill, FrameSize - pcmFill);
                    pcmFill += consumed;
                    if (pcmFill == FrameSize)
                        SendPcm();
                    else if (flush)
                    {
                        if (pcmFill > 0)
                            SendPcm();
                        Native.Check(Native.avcodec_send_frame(context, IntPtr.Zero), "avcodec_send_frame");
                        draining = true;
                    }
                }
                ReceivePackets();
            }

            if (ready.Count == 0)
                return new byte[0];
            byte[] output = ready.Dequeue();
            produced = output.Length;
            return output;
        }

        // Hands the PCM gathered so far to the encoder as one planar float frame.
        private void SendPcm()
        {
            Native.Check(Native.av_frame_make_writable(frame), "av_frame_make_writable");
            int samples = pcmFill / (2 * channels);
            Marshal.WriteInt32(frame, Native.FrameNbSamples, samples);
            Marshal.WriteInt64(frame, Native.FramePts, samplesSent);
            var plane = new float[samples];
            for (int ch = 0; ch < channels; ch++)
            {
                for (int i = 0; i < samples; i++)
                {
                    int at = (i * channels + ch) * 2;
                    plane[i] = (short)(pcm[at] | (pcm[at + 1] << 8)) / 32768f;
                }
                Marshal.Copy(plane, 0, Marshal.ReadIntPtr(frame, ch * IntPtr.Size), samples);
            }
            Native.Check(Native.avcodec_send_frame(context, frame), "avcodec_send_frame");
            samplesSent += samples;
            pcmFill = 0;
        }

        private void ReceivePackets()
        {
            int ret;
            while ((ret = Native.avcodec_receive_packet(context, packet)) == 0)
            {
                int size = Marshal.ReadInt32(packet, Native.PacketSize);
                int header = TransportMux == TransportMux.ADTS ? 7 : 0;
                var output = new byte[header + size];
                Marshal.Copy(Marshal.ReadIntPtr(packet, Native.PacketData), output, header, size);
                Native.av_packet_unref(packet);
                if (header > 0)
                    WriteAdtsHeader(output);
                ready.Enqueue(output);
            }
            if (ret == Native.AVERROR_EOF)
                drained = true;
            else if (ret != Native.AVERROR_EAGAIN)
                Native.Check(ret, "avcodec_receive_packet");
        }

        // 7-byte ADTS header (no CRC): MPEG-4, AAC-LC, the rate index, channel configuration and
        // the length of the whole frame.
        private void WriteAdtsHeader(byte[] output)
        {
            int length = output.Length;
            output[0] = 0xFF;
            output[1] = 0xF1;
            output[2] = (byte)(((2 - 1) << 6) | (rateIndex << 2) | (channels >> 2));
            output[3] = (byte)(((channels & 3) << 6) | (length >> 11));
            output[4] = (byte)((length >> 3) & 0xFF);
            output[5] = (byte)(((length & 7) << 5) | 0x1F);
            output[6] = 0xFC;
        }

        private void Release()
        {
            if (packet != IntPtr.Zero)
                Native.av_packet_free(ref packet);
            if (frame != IntPtr.Zero)
                Native.av_frame_free(ref frame);
            if (context != IntPtr.Zero)
                Native.avcodec_free_context(ref context);
            ready.Clear();
            pcmFill = 0;
            samplesSent = 0;
            draining = drained = false;
        }

        public void Dispose()
        {
            Release();
        }
    }
}
