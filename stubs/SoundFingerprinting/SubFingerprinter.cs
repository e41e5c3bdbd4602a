// Stand-in for SoundFingerprinting: the hashing behind the stand-in. 5512 Hz mono audio is cut into
// Hann-windowed frames; each frame's energy in 33 log-spaced bands (300-2000 Hz) is compared with
// the neighbouring band and with the frame one hop earlier, giving one 32-bit sub-fingerprint.
using SoundFingerprinting.Data;
using System;
using System.Collections.Generic;

namespace SoundFingerprinting
{
    internal sealed class SubFingerprinter
    {
        /// <summary>
        /// SampleRate, FrameSize and Hop are SoundFingerprinting's defaults. The library, though,
        /// hashes Haar-wavelet images of 128 frames over 32 bands from 318 Hz through min-hash,
        /// while this class makes one 32-bit value per frame, so these hashes are not the
        /// library's.
        /// </summary>
        internal const int SampleRate = 5512, FrameSize = 2048, Hop = 64, Bands = 33;
        private static readonly double[] window = new double[FrameSize];
        private static readonly double[] cos = new double[FrameSize / 2], sin = new double[FrameSize / 2];
        private static readonly int[] edges = new int[Bands + 1];

        private float[] buffer = new float[0];
        private long bufferStart, next, prevPosition = -1;
        private double[] prev;
        private readonly int step;

        static SubFingerprinter()
        {
            for (int i = 0; i < FrameSize; i++)
                window[i] = 0.5 - 0.5 * Math.Cos(2 * Math.PI * i / (FrameSize - 1));
            for (int i = 0; i < FrameSize / 2; i++)
            {
                cos[i] = Math.Cos(2 * Math.PI * i / FrameSize);
                sin[i] = -Math.Sin(2 * Math.PI * i / FrameSize);
            }
            for (int i = 0; i <= Bands; i++)
                edges[i] = (int)Math.Round(300 * Math.Pow(2000.0 / 300, (double)i / Bands) * FrameSize / SampleRate);
        }

        /// <summary>firstStride samples are skipped at the start, nextStride samples between frames.</summary>
        internal SubFingerprinter(int firstStride, int nextStride)
        {
            next = firstStride;
            step = Hop + nextStride;
        }

        /// <summary>Appends samples to the stream and hashes every frame that is now complete.</summary>
        internal Hashes Add(float[] samples)
        {
            var joined = new float[buffer.Length + samples.Length];
            Array.Copy(buffer, joined, buffer.Length);
            Array.Copy(samples, 0, joined, buffer.Length, samples.Length);
            buffer = joined;

            var values = new List<uint>();
            var positions = new List<long>();
            for (; next + FrameSize <= bufferStart + buffer.Length; next += step)
            {
                if (next - Hop < bufferStart)
                    continue;
                var before = prevPosition == next - Hop ? prev : Energies(next - Hop);
                var current = Energies(next);
                if (before != null && current != null)
                {
                    uint bits = 0;
                    for (int m = 0; m < Bands - 1; m++)
                        if ((current[m] - current[m + 1]) - (before[m] - before[m + 1]) > 0)
                            bits |= 1u << m;
                    values.Add(bits);
                    positions.Add(next);
                }
                prev = current;
                prevPosition = next;
            }

            // Keeps what the next frame and the frame one hop before it still need.
            int drop = (int)Math.Max(0, Math.Min(next - Hop - bufferStart, buffer.Length));
            var kept = new float[buffer.Length - drop];
            Array.Copy(buffer, drop, kept, 0, kept.Length);
            buffer = kept;
            bufferStart += drop;
            return new Hashes(values.ToArray(), positions.ToArray());
        }

        internal static int Distance(uint a, uint b)
        {
            uint x = a ^ b;
            int n = 0;
            for (; x != 0; n++)
                x &= x - 1;
            return n;
        }

        /// <summary>Band energies of the frame at a stream position, null when the frame is silent.</summary>
        private double[] Energies(long position)
        {
            int offset = (int)(position - bufferStart);
            var re = new double[FrameSize];
            var im = new double[FrameSize];
            double power = 0;
            for (int i = 0; i < FrameSize; i++)
            {
                power += buffer[offset + i] * buffer[offset + i];
                re[i] = buffer[offset + i] * window[i];
            }
            if (power / FrameSize < 1e-8)
                return null;
            Fft(re, im);
            var bands = new double[Bands];
            for (int b = 0; b < Bands; b++)
                for (int k = edges[b]; k < edges[b + 1]; k++)
                    bands[b] += re[k] * re[k] + im[k] * im[k];
            return bands;
        }

        private static void Fft(double[] re, double[] im)
        {
            int n = re.Length;
            for (int i = 1, j = 0; i < n; i++)
            {
                int bit = n >> 1;
                for (; (j & bit) != 0; bit >>= 1)
                    j ^= bit;
                j ^= bit;
                if (i < j)
                {
                    (re[i], re[j]) = (re[j], re[i]);
                    (im[i], im[j]) = (im[j], im[i]);
                }
            }
            for (int len = 2; len <= n; len <<= 1)
            {
                for (int i = 0; i < n; i += len)
                    for (int k = 0; k < len / 2; k++)
                    {
                        double wr = cos[k * (n / len)], wi = sin[k * (n / len)];
                        int a = i + k, b = i + k + len / 2;
                        double xr = re[b] * wr - im[b] * wi, xi = re[b] * wi + im[b] * wr;
                        re[b] = re[a] - xr; im[b] = im[a] - xi;
                        re[a] += xr; im[a] += xi;
                    }
            }
        }
    }
}
