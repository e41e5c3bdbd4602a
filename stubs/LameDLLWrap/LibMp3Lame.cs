// Stand-in for LameDLLWrap's LibMp3Lame: one LAME encoder, handed on by P/Invoke to Debian's
// libmp3lame0 (libmp3lame.so.0). Members are those that 006 (webencoder) and Mp3Encoder call.
using System;
using System.Runtime.InteropServices;

namespace LameDLLWrap
{
    public class LibMp3Lame : IDisposable
    {
        private IntPtr lame;

        public LibMp3Lame()
        {
            lame = Native.lame_init();
            if (lame == IntPtr.Zero)
                throw new InvalidOperationException("lame_init failed");
            // The frames go to streams, never to a file whose first frame could be rewritten
            // afterwards, so no Xing/Info tag frame is reserved.
            Native.lame_set_bWriteVbrTag(lame, 0);
        }

        public int InputSampleRate
        {
            get => Native.lame_get_in_samplerate(lame);
            set => Native.lame_set_in_samplerate(lame, value);
        }

        public int NumChannels
        {
            get => Native.lame_get_num_channels(lame);
            set => Native.lame_set_num_channels(lame, value);
        }

        /// <summary>Bitrate in kbit/s.</summary>
        public int BitRate
        {
            get => Native.lame_get_brate(lame);
            set => Native.lame_set_brate(lame, value);
        }

        internal int OutputSampleRate
        {
            set => Native.lame_set_out_samplerate(lame, value);
        }

        /// <summary>LAME's vbr_mode (0 is constant bitrate).</summary>
        internal int VBR
        {
            set => Native.lame_set_VBR(lame, value);
        }

        /// <summary>Samples per channel in one MP3 frame; known after InitParams.</summary>
        internal int FrameSize => Native.lame_get_framesize(lame);

        /// <summary>Applies one of LAME's presets (its preset_mode numbers, e.g. 410 for V9).</summary>
        public void SetPreset(int preset)
        {
            Native.lame_set_preset(lame, preset);
        }

        public void InitParams()
        {
            if (Native.lame_init_params(lame) < 0)
                throw new InvalidOperationException("lame_init_params refused the settings");
        }

        /// <summary>
        /// Encodes nSamples 16-bit samples (all channels counted) interleaved as NumChannels says,
        /// or, with mono, one channel that feeds every output channel. Returns the bytes of MP3
        /// written to output, or LAME's negative error code.
        /// </summary>
        public int Write(short[] samples, int nSamples, byte[] output, int outputSize, bool mono)
        {
            if (mono || NumChannels == 1)
                return Native.lame_encode_buffer(lame, samples, samples, nSamples, output, outputSize);
            return Native.lame_encode_buffer_interleaved(lame, samples, nSamples / NumChannels, output, outputSize);
        }

        /// <summary>
        /// As the 16-bit Write, for 32-bit float samples in the range -1 to 1.
        /// </summary>
        public int Write(float[] samples, int nSamples, byte[] output, int outputSize, bool mono)
        {
            if (mono || NumChannels == 1)
                return Native.lame_encode_buffer_ieee_float(lame, samples, samples, nSamples, output, outputSize);
            return Native.lame_encode_buffer_interleaved_ieee_float(lame, samples, nSamples / NumChannels, output, outputSize);
        }

        /// <summary>Encodes what LAME still holds and writes the last frames.</summary>
        public int Flush(byte[] output, int outputSize)
        {
            return Native.lame_encode_flush(lame, output, outputSize);
        }

        public void Dispose()
        {
            if (lame != IntPtr.Zero)
            {
                Native.lame_close(lame);
                lame = IntPtr.Zero;
            }
        }

        private static class Native
        {
            const string Lame = "libmp3lame.so.0";

            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern IntPtr lame_init();
            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern int lame_close(IntPtr lame);
            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern int lame_set_in_samplerate(IntPtr lame, int rate);
            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern int lame_get_in_samplerate(IntPtr lame);
            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern int lame_set_out_samplerate(IntPtr lame, int rate);
            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern int lame_set_num_channels(IntPtr lame, int channels);
            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern int lame_get_num_channels(IntPtr lame);
            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern int lame_set_brate(IntPtr lame, int kbps);
            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern int lame_get_brate(IntPtr lame);
            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern int lame_set_VBR(IntPtr lame, int mode);
            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern int lame_set_bWriteVbrTag(IntPtr lame, int write);
            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern int lame_set_preset(IntPtr lame, int preset);
            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern int lame_init_params(IntPtr lame);
            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern int lame_get_framesize(IntPtr lame);
            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern int lame_encode_buffer(IntPtr lame, short[] left, short[] right, int samples, byte[] output, int outputSize);
            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern int lame_encode_buffer_interleaved(IntPtr lame, short[] pcm, int samplesPerChannel, byte[] output, int outputSize);
            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern int lame_encode_buffer_ieee_float(IntPtr lame, float[] left, float[] right, int samples, byte[] output, int outputSize);
            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern int lame_encode_buffer_interleaved_ieee_float(IntPtr lame, float[] pcm, int samplesPerChannel, byte[] output, int outputSize);
            [DllImport(Lame, CallingConvention = CallingConvention.Cdecl)]
            public static extern int lame_encode_flush(IntPtr lame, byte[] output, int outputSize);
        }
    }
}
