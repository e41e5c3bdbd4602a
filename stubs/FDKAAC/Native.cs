// Stand-in for FDKAAC: the few libavcodec/libavutil calls (Debian's libavcodec59, libavutil57,
// FFmpeg 5.1) that AacEncoder hands the encoding on to.
using System;
using System.Runtime.InteropServices;
using System.Text;

namespace FDKAAC
{
    internal static class Native
    {
        const string Avcodec = "libavcodec.so.59";
        const string Avutil = "libavutil.so.57";

        public const int AV_SAMPLE_FMT_FLTP = 8;
        public const int AVERROR_EAGAIN = -11;
        public static readonly int AVERROR_EOF = -('E' | ('O' << 8) | ('F' << 16) | (' ' << 24));

        // AVCodecContext, AVFrame and AVPacket fields that no function or option sets. FFmpeg
        // keeps public fields in place within a major version, and AVFrame.ch_layout exists from
        // libavutil 57.24 on (checked in Init, as is sample_rate beside sample_fmt).
        public const int ContextSampleRate = 352;
        public const int ContextSampleFmt = 360;
        public const int FrameNbSamples = 112;
        public const int FrameFormat = 116;
        public const int FramePts = 136;
        public const int FrameChLayout = 448;
        public const int PacketData = 24;
        public const int PacketSize = 32;

        [DllImport(Avcodec, CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr avcodec_find_encoder_by_name(string name);
        [DllImport(Avcodec, CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr avcodec_alloc_context3(IntPtr codec);
        [DllImport(Avcodec, CallingConvention = CallingConvention.Cdecl)]
        public static extern int avcodec_open2(IntPtr context, IntPtr codec, IntPtr options);
        [DllImport(Avcodec, CallingConvention = CallingConvention.Cdecl)]
        public static extern void avcodec_free_context(ref IntPtr context);
        [DllImport(Avcodec, CallingConvention = CallingConvention.Cdecl)]
        public static extern int avcodec_send_frame(IntPtr context, IntPtr frame);
        [DllImport(Avcodec, CallingConvention = CallingConvention.Cdecl)]
        public static extern int avcodec_receive_packet(IntPtr context, IntPtr packet);
        [DllImport(Avcodec, CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr av_packet_alloc();
        [DllImport(Avcodec, CallingConvention = CallingConvention.Cdecl)]
        public static extern void av_packet_unref(IntPtr packet);
        [DllImport(Avcodec, CallingConvention = CallingConvention.Cdecl)]
        public static extern void av_packet_free(ref IntPtr packet);

        [DllImport(Avutil, CallingConvention = CallingConvention.Cdecl)]
        public static extern uint avutil_version();
        [DllImport(Avutil, CallingConvention = CallingConvention.Cdecl)]
        public static extern int av_opt_set(IntPtr obj, string name, string value, int searchFlags);
        [DllImport(Avutil, CallingConvention = CallingConvention.Cdecl)]
        public static extern int av_opt_set_int(IntPtr obj, string name, long value, int searchFlags);
        [DllImport(Avutil, CallingConvention = CallingConvention.Cdecl)]
        public static extern int av_opt_get_int(IntPtr obj, string name, int searchFlags, out long value);
        [DllImport(Avutil, CallingConvention = CallingConvention.Cdecl)]
        public static extern IntPtr av_frame_alloc();
        [DllImport(Avutil, CallingConvention = CallingConvention.Cdecl)]
        public static extern void av_frame_free(ref IntPtr frame);
        [DllImport(Avutil, CallingConvention = CallingConvention.Cdecl)]
        public static extern int av_frame_get_buffer(IntPtr frame, int align);
        [DllImport(Avutil, CallingConvention = CallingConvention.Cdecl)]
        public static extern int av_frame_make_writable(IntPtr frame);
        [DllImport(Avutil, CallingConvention = CallingConvention.Cdecl)]
        public static extern void av_channel_layout_default(IntPtr layout, int channels);
        [DllImport(Avutil, CallingConvention = CallingConvention.Cdecl)]
        static extern int av_strerror(int error, StringBuilder buffer, UIntPtr size);

        /// <summary>Throws with FFmpeg's own message when ret is an error code.</summary>
        public static int Check(int ret, string what)
        {
            if (ret < 0)
            {
                var text = new StringBuilder(256);
                av_strerror(ret, text, (UIntPtr)text.Capacity);
                throw new InvalidOperationException("libavcodec: " + what + " failed: " + text);
            }
            return ret;
        }
    }
}
