// Stand-in for the native Hydra sync engine: a small working replacement that reads each sequence's audio
// through libsndfile.so.1 (sf_readf_float) and places clips by correlating loudness envelopes.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Runtime.InteropServices;
using System.Security;
using System.Text;
using System.Xml;

namespace DotNetWrappers
{
    internal static class HydraEngine
    {
        private const double Step = 0.01;          // envelope step in seconds
        private const int MinHalfPoints = 10;      // a clip's halves need this many envelope points for a slope

        private class Sequence
        {
            public string Uid;
            public string Audio;
            public double[] Envelope;
            public Sequence Master;                 // clips: the master it belongs to, or null
            public double Lag;                      // clips: start minus the master's start, seconds
            public double Slope;
            public List<Sequence> Clips = new List<Sequence>();   // masters: the clips that belong to it
        }

        internal static int Run(byte[] input, byte[] results, ProgressDelegate progress, byte[] error, bool tryHard)
        {
            List<Sequence> masters = new List<Sequence>();
            List<Sequence> clips = new List<Sequence>();
            double timebase;
            try
            {
                string text = Encoding.UTF8.GetString(input).TrimEnd('\0').TrimStart('\uFEFF');
                XmlDocument doc = new XmlDocument();
                doc.LoadXml(text);
                XmlElement root = doc.DocumentElement;
                if (root.Name != "hydra") throw new XmlException("the root element is not <hydra>");
                if (!double.TryParse(root.GetAttribute("timebase"), NumberStyles.Float, CultureInfo.InvariantCulture, out timebase)
                    || timebase <= 0)
                    timebase = 30;
                foreach (XmlNode node in root.GetElementsByTagName("sequence"))
                {
                    XmlElement element = (XmlElement)node;
                    Sequence seq = new Sequence();
                    seq.Uid = element.GetAttribute("uid");
                    seq.Audio = element.GetAttribute("audio");
                    string track = element.GetAttribute("track").Trim();
                    if (track == "10001") masters.Add(seq);
                    else if (track == "0") clips.Add(seq);
                }
            }
            catch (Exception ex)
            {
                HydraNativeMethods.WriteText(error, "Cannot parse the Hydra input: " + ex.Message);
                return 1;
            }

            double threshold = tryHard ? 0.3 : 0.5;
            HydraNativeMethods.Log("Hydra: " + masters.Count + " master(s), " + clips.Count + " clip(s), threshold " +
                                   threshold.ToString(CultureInfo.InvariantCulture));

            foreach (Sequence seq in masters.Concat(clips))
            {
                if (HydraNativeMethods.Cancelled) return 3;
                seq.Envelope = ReadEnvelope(seq.Audio);
                if (seq.Envelope == null)
                {
                    HydraNativeMethods.WriteText(error, "Cannot read the audio file " + seq.Audio);
                    HydraNativeMethods.Log("Hydra: cannot read " + seq.Audio);
                    return 1;
                }
            }

            IntPtr data = Marshal.AllocHGlobal(4);
            try
            {
                Marshal.WriteInt32(data, 0);
                for (int i = 0; i < clips.Count; i++)
                {
                    if (HydraNativeMethods.Cancelled) return 3;
                    Sequence clip = clips[i];
                    double bestScore = double.NegativeInfinity;
                    foreach (Sequence master in masters)
                    {
                        double score;
                        double lag = BestLag(master.Envelope, clip.Envelope, HalfOfShorter(master.Envelope.Length, clip.Envelope.Length), out score);
                        if (score > bestScore)
                        {
                            bestScore = score;
                            clip.Master = master;
                            clip.Lag = lag * Step;
                        }
                    }
                    if (bestScore >= threshold)
                    {
                        clip.Master.Clips.Add(clip);
                        HydraNativeMethods.Log("Hydra: clip " + clip.Uid + " at " + clip.Lag.ToString("0.000", CultureInfo.InvariantCulture) +
                                               " s in master " + clip.Master.Uid + ", score " + bestScore.ToString("0.000", CultureInfo.InvariantCulture));
                    }
                    else
                    {
                        clip.Master = null;
                        HydraNativeMethods.Log("Hydra: clip " + clip.Uid + " matches no master (best score " +
                                               (masters.Count > 0 ? bestScore.ToString("0.000", CultureInfo.InvariantCulture) : "none") + ")");
                    }
                    if (progress != null) progress((float)(i + 1) / clips.Count, data);
                }
            }
            finally
            {
                Marshal.FreeHGlobal(data);
            }

            foreach (Sequence master in masters)
            {
                if (HydraNativeMethods.Cancelled) return 3;
                master.Slope = MasterSlope(master, threshold);
                if (master.Slope != 0)
                    HydraNativeMethods.Log("Hydra: master " + master.Uid + " slope " + master.Slope.ToString("R", CultureInfo.InvariantCulture));
            }

            string xml = ResultsXml(masters, clips, timebase);
            byte[] bytes = Encoding.UTF8.GetBytes(xml);
            if (results == null || bytes.Length > results.Length)
            {
                HydraNativeMethods.WriteText(error, "The results (" + bytes.Length + " bytes) do not fit the results buffer.");
                return 2;
            }
            HydraNativeMethods.WriteText(results, xml);
            return 0;
        }

        /// <summary>Groups: each master with its clips, then each unmatched clip alone; starts in frames from 0.</summary>
        private static string ResultsXml(List<Sequence> masters, List<Sequence> clips, double timebase)
        {
            StringBuilder sb = new StringBuilder("<results>");
            foreach (Sequence master in masters)
            {
                double earliest = 0;
                foreach (Sequence clip in master.Clips) earliest = Math.Min(earliest, clip.Lag);
                sb.Append("<group>");
                AppendEvent(sb, master, -earliest, timebase);
                foreach (Sequence clip in master.Clips) AppendEvent(sb, clip, clip.Lag - earliest, timebase);
                sb.Append("</group>");
            }
            foreach (Sequence clip in clips)
            {
                if (clip.Master != null) continue;
                sb.Append("<group>");
                AppendEvent(sb, clip, 0, timebase);
                sb.Append("</group>");
            }
            sb.Append("</results>");
            return sb.ToString();
        }

        private static void AppendEvent(StringBuilder sb, Sequence seq, double startSeconds, double timebase)
        {
            long frames = (long)Math.Round(startSeconds * timebase, MidpointRounding.AwayFromZero);
            sb.Append("<event uid=\"").Append(SecurityElement.Escape(seq.Uid)).Append("\" start=\"")
              .Append(frames.ToString(CultureInfo.InvariantCulture)).Append("\" slope=\"")
              .Append(seq.Slope.ToString("R", CultureInfo.InvariantCulture)).Append("\" />");
        }

        /// <summary>
        /// The master's clock drift from its longest clip: where the clip's two halves lie in the master. The master
        /// lasts 1 + slope times as long as the clip, so slope = (lag2 - lag1) / h - 1; 0 when it can't be measured.
        /// </summary>
        private static double MasterSlope(Sequence master, double threshold)
        {
            Sequence longest = null;
            foreach (Sequence clip in master.Clips)
                if (longest == null || clip.Envelope.Length > longest.Envelope.Length) longest = clip;
            if (longest == null) return 0;

            double[] env = longest.Envelope;
            int half = env.Length / 2;
            if (half < MinHalfPoints || env.Length - half < MinHalfPoints) return 0;
            double[] first = new double[half];
            double[] second = new double[env.Length - half];
            Array.Copy(env, 0, first, 0, first.Length);
            Array.Copy(env, half, second, 0, second.Length);

            double[] m = master.Envelope;
            double score1, score2;
            double lag1 = BestLag(m, first, MostOf(first.Length), out score1) * Step;
            double lag2 = BestLag(m, second, MostOf(second.Length), out score2) * Step;
            if (score1 < threshold || score2 < threshold) return 0;

            double h = half * Step;
            if (Math.Abs(lag2 - lag1 - h) < Step) return 0;
            double slope = (lag2 - lag1) / h - 1;
            // More than 1 % is no clock drift: one half was placed by chance, so there is no measurement.
            if (Math.Abs(slope) > 0.01) return 0;
            return slope;
        }

        /// <summary>A clip's half is placed only where at least three quarters of it lie in the master.</summary>
        private static int MostOf(int n)
        {
            return (3 * n + 3) / 4;
        }

        private static int HalfOfShorter(int n, int m)
        {
            return (Math.Min(n, m) + 1) / 2;
        }

        /// <summary>
        /// The lag (in envelope steps, refined between steps by a parabola through the peak) at which b best matches
        /// a, b[j] lying at a[j + lag], over the lags where they overlap by at least minOverlap points. score is the
        /// Pearson correlation over the overlap at the best whole step, -1 when there is none.
        /// </summary>
        private static double BestLag(double[] a, double[] b, int minOverlap, out double score)
        {
            int n = a.Length, m = b.Length;
            score = -1;
            minOverlap = Math.Max(minOverlap, 2);
            int lo = minOverlap - m, hi = n - minOverlap;
            if (lo > hi) return 0;

            double[] pa = new double[n + 1], pa2 = new double[n + 1];
            for (int i = 0; i < n; i++)
            {
                pa[i + 1] = pa[i] + a[i];
                pa2[i + 1] = pa2[i] + a[i] * a[i];
            }
            double[] pb = new double[m + 1], pb2 = new double[m + 1];
            for (int j = 0; j < m; j++)
            {
                pb[j + 1] = pb[j] + b[j];
                pb2[j + 1] = pb2[j] + b[j] * b[j];
            }

            double[] r = new double[hi - lo + 1];
            int best = -1;
            for (int lag = lo; lag <= hi; lag++)
            {
                int k = lag - lo;
                int j0 = Math.Max(0, -lag), j1 = Math.Min(m, n - lag);
                int len = j1 - j0;
                r[k] = double.NaN;
                if (len < minOverlap) continue;

                double sa = pa[j1 + lag] - pa[j0 + lag], sa2 = pa2[j1 + lag] - pa2[j0 + lag];
                double sb = pb[j1] - pb[j0], sb2 = pb2[j1] - pb2[j0];
                double va = sa2 - sa * sa / len, vb = sb2 - sb * sb / len;
                if (va <= 1e-12 * sa2 || vb <= 1e-12 * sb2) continue;   // flat: no correlation

                double cross = 0;
                for (int j = j0; j < j1; j++) cross += a[j + lag] * b[j];
                r[k] = (cross - sa * sb / len) / Math.Sqrt(va * vb);
                if (best < 0 || r[k] > r[best]) best = k;
            }
            if (best < 0) return 0;

            score = r[best];
            double offset = 0;
            if (best > 0 && best < r.Length - 1 && !double.IsNaN(r[best - 1]) && !double.IsNaN(r[best + 1]))
            {
                double denom = r[best - 1] - 2 * r[best] + r[best + 1];
                if (denom < 0) offset = Math.Max(-0.5, Math.Min(0.5, 0.5 * (r[best - 1] - r[best + 1]) / denom));
            }
            return lo + best + offset;
        }

        /// <summary>Mean absolute value of the mono mix per 10 ms block; null when the file can't be read.</summary>
        private static double[] ReadEnvelope(string path)
        {
            if (string.IsNullOrEmpty(path)) return null;
            SF_INFO info = new SF_INFO();
            IntPtr file = SFNativeMethods.wchar_open(path, SFNativeMethods.SFM_READ, ref info);
            if (file == IntPtr.Zero) return null;

            int ch = Math.Max(1, info.channels);
            int block = Math.Max(1, (int)Math.Round(info.samplerate * Step));
            List<double> envelope = new List<double>();
            float[] buf = new float[block * 64 * ch];
            double sum = 0;
            int count = 0;
            long got;
            while ((got = SFNativeMethods.readf_float(file, buf, block * 64)) > 0)
            {
                for (int f = 0; f < got; f++)
                {
                    double mono = 0;
                    for (int c = 0; c < ch; c++) mono += buf[f * ch + c];
                    sum += Math.Abs(mono / ch);
                    if (++count == block)
                    {
                        envelope.Add(sum / block);
                        sum = 0;
                        count = 0;
                    }
                }
            }
            if (count > 0) envelope.Add(sum / count);
            SFNativeMethods.close(file);
            return envelope.ToArray();
        }
    }
}
