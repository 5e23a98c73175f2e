// Stand-in for the Windows audio extraction wrapper: slicing and clock-drift resampling, handed on to
// libsndfile.so.1 (frames read and written through sf_readf_double / sf_writef_double).
using System;

namespace DotNetWrappers
{
    public static partial class AudioExtractWrapper
    {
        private const int ChunkFrames = 65536;

        /// <summary>
        /// outFile is inFile resampled (linear interpolation) to last 1/(1+slope) of its length; channels, rate and
        /// sample format kept. 0 done, 2 when |slope| > 0.01 (nothing written), negative on failure.
        /// </summary>
        public static unsafe int resampleKeepingChannels(string inFile, string outFile, AudioProgressDelegate progress, double slope)
        {
            if (Math.Abs(slope) > 0.01) return 2;

            SF_INFO info = new SF_INFO();
            IntPtr input = SFNativeMethods.wchar_open(inFile, SFNativeMethods.SFM_READ, ref info);
            if (input == IntPtr.Zero) return -1;

            SF_INFO outInfo = new SF_INFO();
            outInfo.samplerate = info.samplerate;
            outInfo.channels = info.channels;
            outInfo.format = info.format;
            IntPtr output = SFNativeMethods.wchar_open(outFile, SFNativeMethods.SFM_WRITE, ref outInfo);
            if (output == IntPtr.Zero)
            {
                SFNativeMethods.close(input);
                return -2;
            }
            // Same sample format on both sides: work in the file's own integer units, no scaling.
            SFNativeMethods.SetNormDouble(input, false);
            SFNativeMethods.SetNormDouble(output, false);

            int ch = info.channels;
            double ratio = 1.0 + slope;
            long inFrames = info.frames;
            long outFrames = inFrames > 0 ? (long)Math.Round(inFrames / ratio) : 0;

            double[] buf = new double[(ChunkFrames + 2) * ch];   // input frames [bufStart, bufStart + bufLen)
            long bufStart = 0;
            int bufLen = 0;
            bool eof = false;
            double[] outBuf = new double[ChunkFrames * ch];
            int outLen = 0;
            int result = 0;

            if (progress != null) progress(0f);
            for (long i = 0; i < outFrames && result == 0; i++)
            {
                double pos = i * ratio;
                long idx = (long)Math.Floor(pos);
                double frac = pos - idx;
                if (idx >= inFrames - 1)
                {
                    idx = inFrames - 1;
                    frac = 0;
                }
                long need = frac > 0 ? idx + 1 : idx;

                while (need >= bufStart + bufLen && !eof)
                {
                    int drop = (int)Math.Min(idx - bufStart, (long)bufLen);
                    if (drop > 0)
                    {
                        Array.Copy(buf, drop * ch, buf, 0, (bufLen - drop) * ch);
                        bufStart += drop;
                        bufLen -= drop;
                    }
                    long got;
                    fixed (double* p = &buf[bufLen * ch])
                        got = SFNativeMethods.readf_double(input, p, ChunkFrames + 2 - bufLen);
                    if (got <= 0) eof = true;
                    else bufLen += (int)got;
                }
                if (need >= bufStart + bufLen)
                {
                    result = -3;   // the file ended before its stated length
                    break;
                }

                int a = (int)(idx - bufStart) * ch;
                for (int c = 0; c < ch; c++)
                {
                    double v = buf[a + c];
                    if (frac > 0) v += (buf[a + ch + c] - v) * frac;
                    outBuf[outLen * ch + c] = v;
                }
                outLen++;
                if (outLen == ChunkFrames || i == outFrames - 1)
                {
                    if (!WriteFrames(output, outBuf, outLen)) result = -4;
                    outLen = 0;
                    if (progress != null) progress((float)(100.0 * (i + 1) / outFrames));
                }
            }

            SFNativeMethods.close(input);
            SFNativeMethods.close(output);
            if (result == 0 && progress != null) progress(100f);
            return result;
        }

        /// <summary>
        /// outFile holds paddingStart seconds of silence, then audioFile from relativeStart to relativeEnd seconds,
        /// then silence up to duration seconds in all; the source's rate and channels. limitBits 1 writes 16-bit
        /// PCM, 0 keeps the source's sample format. The file type follows outFile's extension (WAV when unknown).
        /// </summary>
        public static unsafe int sliceAudioWithPadding(string audioFile, double paddingStart, string outFile, double relativeStart,
                                                       double relativeEnd, double duration, int limitBits)
        {
            SF_INFO info = new SF_INFO();
            IntPtr input = SFNativeMethods.wchar_open(audioFile, SFNativeMethods.SFM_READ, ref info);
            if (input == IntPtr.Zero) return -1;

            int major = SFNativeMethods.MajorFormatForExtension(outFile);
            if (major == 0) major = SFNativeMethods.SF_FORMAT_WAV;
            int sub = limitBits == 1 ? SFNativeMethods.SF_FORMAT_PCM_16 : info.format & SFNativeMethods.SF_FORMAT_SUBMASK;

            SF_INFO outInfo = new SF_INFO();
            outInfo.samplerate = info.samplerate;
            outInfo.channels = info.channels;
            outInfo.format = major | sub;
            if (SFNativeMethods.format_check(ref outInfo) == 0) outInfo.format = SFNativeMethods.SF_FORMAT_WAV | sub;
            if (SFNativeMethods.format_check(ref outInfo) == 0) outInfo.format = SFNativeMethods.SF_FORMAT_WAV | SFNativeMethods.SF_FORMAT_PCM_16;

            IntPtr output = SFNativeMethods.wchar_open(outFile, SFNativeMethods.SFM_WRITE, ref outInfo);
            if (output == IntPtr.Zero)
            {
                SFNativeMethods.close(input);
                return -2;
            }
            if ((outInfo.format & SFNativeMethods.SF_FORMAT_SUBMASK) == (info.format & SFNativeMethods.SF_FORMAT_SUBMASK))
            {
                // Same sample format: copy the values unscaled so they come out exactly as they went in.
                SFNativeMethods.SetNormDouble(input, false);
                SFNativeMethods.SetNormDouble(output, false);
            }

            int rate = info.samplerate;
            int ch = info.channels;
            long total = Math.Max(0L, (long)Math.Round(duration * rate));
            long pad = Math.Min(total, Math.Max(0L, (long)Math.Round(paddingStart * rate)));
            long start = Math.Min(info.frames, Math.Max(0L, (long)Math.Round(relativeStart * rate)));
            long end = Math.Min(info.frames, Math.Max(start, (long)Math.Round(relativeEnd * rate)));
            long content = Math.Min(end - start, total - pad);
            long tail = total - pad - content;

            double[] buf = new double[ChunkFrames * ch];
            int result = 0;

            if (!WriteSilence(output, buf, pad)) result = -4;

            if (result == 0 && content > 0 && SFNativeMethods.seek(input, start, SFNativeMethods.SEEK_SET) < 0) result = -3;
            long left = content;
            while (result == 0 && left > 0)
            {
                long want = Math.Min(left, (long)ChunkFrames);
                long got;
                fixed (double* p = buf)
                    got = SFNativeMethods.readf_double(input, p, want);
                if (got <= 0)
                {
                    result = -3;
                    break;
                }
                if (!WriteFrames(output, buf, (int)got)) result = -4;
                left -= got;
            }

            if (result == 0 && !WriteSilence(output, buf, tail)) result = -4;

            SFNativeMethods.close(input);
            SFNativeMethods.close(output);
            return result;
        }

        private static unsafe bool WriteFrames(IntPtr output, double[] buf, int frames)
        {
            if (frames <= 0) return true;
            long written;
            fixed (double* p = buf)
                written = SFNativeMethods.writef_double(output, p, frames);
            return written == frames;
        }

        /// <summary>Writes frames of silence, using buf (ChunkFrames frames long) cleared to zero.</summary>
        private static bool WriteSilence(IntPtr output, double[] buf, long frames)
        {
            Array.Clear(buf, 0, buf.Length);
            while (frames > 0)
            {
                int n = (int)Math.Min(frames, (long)ChunkFrames);
                if (!WriteFrames(output, buf, n)) return false;
                frames -= n;
            }
            return true;
        }
    }
}
