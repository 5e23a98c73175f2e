// Stand-in for the Windows audio extraction wrapper (QuickTime / DirectShow): the decoding, resampling and
// muxing calls here are handed on to the ffmpeg program, run as a process found on PATH.
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Threading.Tasks;

namespace DotNetWrappers
{
    /// <summary>Progress of an audio job, percentDone from 0 to 100.</summary>
    public delegate int AudioProgressDelegate(float percentDone);

    public static partial class AudioExtractWrapper
    {
        private const int CannotRun = -3;
        private const int DiskFull = -7;
        private const int NotStarted = int.MinValue;

        /// <summary>0 when ffmpeg can be run, else non-zero.</summary>
        public static int QuickTime_Installed()
        {
            string ffmpeg = FindOnPath("ffmpeg");
            if (ffmpeg == null) return 1;
            string output;
            int code = RunProcess(ffmpeg, "-version", 0, null, out output);
            return code == 0 ? 0 : 1;
        }

        /// <summary>The media file's first sound stream as a 48 kHz 16-bit PCM WAV.</summary>
        public static int Extract(string media, string wavOut, AudioProgressDelegate progress)
        {
            return RunFfmpeg("-i " + Quote(media) + " -map 0:a:0 -acodec pcm_s16le -ar 48000 -f wav " + Quote(wavOut),
                             media, wavOut, progress);
        }

        /// <summary>inFile as a 48 kHz 16-bit PCM WAV, channels kept: the same conversion as Extract.</summary>
        public static int resampleAudio(string inFile, string outFile, AudioProgressDelegate progress)
        {
            return Extract(inFile, outFile, progress);
        }

        /// <summary>Compressed audio decoded to a 16-bit WAV at its own rate.</summary>
        public static int Qtax_AudioDump(string inFile, string outFile)
        {
            return RunFfmpeg("-i " + Quote(inFile) + " -map 0:a:0 -acodec pcm_s16le -f wav " + Quote(outFile),
                             inFile, outFile, null);
        }

        /// <summary>Compressed audio decoded to a 16-bit WAV, as stereo when stereo is true.</summary>
        public static int Dsax_ExtractionStereo(string inFile, string outFile, bool stereo, AudioProgressDelegate progress)
        {
            string channels = stereo ? " -ac 2" : "";
            return RunFfmpeg("-i " + Quote(inFile) + " -map 0:a:0 -acodec pcm_s16le" + channels + " -f wav " + Quote(outFile),
                             inFile, outFile, progress);
        }

        /// <summary>inFile as a 16-bit PCM WAV at sampleRate.</summary>
        public static int ConvertToWav(string inFile, string outFile, int sampleRate)
        {
            return RunFfmpeg("-i " + Quote(inFile) + " -map 0:a:0 -acodec pcm_s16le -ar " +
                             sampleRate.ToString(CultureInfo.InvariantCulture) + " -f wav " + Quote(outFile),
                             inFile, outFile, null);
        }

        /// <summary>outFile (QuickTime) holds the video's picture stream, copied, with audio as its only sound.</summary>
        public static int ReplaceAudioMov(string video, string audio, string outFile)
        {
            if (SamePath(video, outFile)) return -1;
            return RunFfmpeg("-i " + Quote(video) + " -i " + Quote(audio) +
                             " -map 0:v:0 -map 1:a:0 -c:v copy -c:a pcm_s16le -f mov " + Quote(outFile),
                             video, outFile, null);
        }

        /// <summary>outFile (AVI) holds the video's picture stream, copied, with audio as its only sound.</summary>
        public static int ReplaceAudioAvi(string video, string audio, string outFile, int flag)
        {
            if (SamePath(video, outFile)) return -1;
            return RunFfmpeg("-i " + Quote(video) + " -i " + Quote(audio) +
                             " -map 0:v:0 -map 1:a:0 -c:v copy -c:a pcm_s16le -f avi " + Quote(outFile),
                             video, outFile, null);
        }

        /// <summary>
        /// Runs ffmpeg with the given input/output arguments. 0 on success, -3 when ffmpeg can't be run, -7 when the
        /// disk is full, -1 when the input can't be read, -2 when it has no sound stream, -4 on any other failure.
        /// </summary>
        private static int RunFfmpeg(string args, string inFile, string outFile, AudioProgressDelegate progress)
        {
            string ffmpeg = FindOnPath("ffmpeg");
            if (ffmpeg == null) return CannotRun;

            double duration = progress != null ? MediaDuration(inFile) : 0;
            string prefix = "-nostdin -y -loglevel error" + (progress != null ? " -nostats -progress pipe:1 " : " ");
            if (progress != null) progress(0f);

            string stderr;
            int code = RunProcess(ffmpeg, prefix + args, duration, progress, out stderr);
            if (code == NotStarted) return CannotRun;

            int result = 0;
            if (code != 0)
            {
                HydraNativeMethods.Log("ffmpeg exited with " + code + ": " + stderr.Trim());
                if (stderr.Contains("No space left on device")) result = DiskFull;
                else if (stderr.Contains("matches no streams") || stderr.Contains("does not contain any stream")) result = -2;
                else if (!File.Exists(inFile) || stderr.Contains("Invalid data found") || stderr.Contains("No such file or directory")
                         || stderr.Contains("Permission denied")) result = -1;
                else result = -4;
                try { if (File.Exists(outFile)) File.Delete(outFile); } catch (Exception) { }
            }

            if (progress != null) progress(100f);
            return result;
        }

        /// <summary>
        /// Runs a program, reading "out_time_ms=" lines of its standard output as progress against duration seconds.
        /// Returns its exit code, or NotStarted when it can't be started; stderr receives its standard error.
        /// </summary>
        private static int RunProcess(string program, string args, double duration, AudioProgressDelegate progress, out string stderr)
        {
            ProcessStartInfo psi = new ProcessStartInfo(program, args);
            psi.UseShellExecute = false;
            psi.CreateNoWindow = true;
            psi.RedirectStandardOutput = true;
            psi.RedirectStandardError = true;

            Process process;
            try
            {
                process = Process.Start(psi);
            }
            catch (Exception)
            {
                stderr = "";
                return NotStarted;
            }
            if (process == null)
            {
                stderr = "";
                return NotStarted;
            }

            using (process)
            {
                Task<string> errors = process.StandardError.ReadToEndAsync();
                string line;
                while ((line = process.StandardOutput.ReadLine()) != null)
                {
                    if (progress == null || duration <= 0 || !line.StartsWith("out_time_ms=")) continue;
                    long micro;
                    if (long.TryParse(line.Substring("out_time_ms=".Length), NumberStyles.Integer, CultureInfo.InvariantCulture, out micro))
                    {
                        double percent = Math.Max(0.0, Math.Min(99.0, micro / 1e6 / duration * 100.0));
                        progress((float)percent);
                    }
                }
                process.WaitForExit();
                stderr = errors.Result;
                return process.ExitCode;
            }
        }

        /// <summary>The media's duration in seconds as ffprobe reports it, 0 when unknown.</summary>
        private static double MediaDuration(string media)
        {
            string ffprobe = FindOnPath("ffprobe");
            if (ffprobe == null) return 0;
            ProcessStartInfo psi = new ProcessStartInfo(ffprobe,
                "-v error -show_entries format=duration -of default=noprint_wrappers=1:nokey=1 " + Quote(media));
            psi.UseShellExecute = false;
            psi.CreateNoWindow = true;
            psi.RedirectStandardOutput = true;
            psi.RedirectStandardError = true;
            try
            {
                using (Process process = Process.Start(psi))
                {
                    Task<string> errors = process.StandardError.ReadToEndAsync();
                    string text = process.StandardOutput.ReadToEnd();
                    process.WaitForExit();
                    errors.Wait();
                    double seconds;
                    if (process.ExitCode == 0 && double.TryParse(text.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, out seconds))
                        return seconds;
                }
            }
            catch (Exception)
            {
            }
            return 0;
        }

        private static string FindOnPath(string name)
        {
            string path = Environment.GetEnvironmentVariable("PATH") ?? "";
            foreach (string dir in path.Split(Path.PathSeparator))
            {
                if (dir.Length == 0) continue;
                string candidate = Path.Combine(dir, name);
                if (File.Exists(candidate)) return candidate;
                if (File.Exists(candidate + ".exe")) return candidate + ".exe";
            }
            return null;
        }

        /// <summary>One argument in double quotes, as Mono splits a command line on Unix (backslash escapes " and \).</summary>
        private static string Quote(string arg)
        {
            return "\"" + arg.Replace("\\", "\\\\").Replace("\"", "\\\"") + "\"";
        }

        private static bool SamePath(string a, string b)
        {
            return string.Equals(Path.GetFullPath(a), Path.GetFullPath(b), StringComparison.Ordinal);
        }
    }
}
