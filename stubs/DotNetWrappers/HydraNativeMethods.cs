// Stand-in for the native Hydra sync engine's entry points. There is no licence here (DaysLeft always refuses);
// logging goes to a file or standard error; Hydra2Main hands on to HydraEngine, which reads the audio through
// libsndfile.so.1.
using System;
using System.IO;
using System.Text;
using System.Threading;

namespace DotNetWrappers
{
    /// <summary>Hydra's progress callback: fraction done (0..1) and a pointer to an int owned by the engine.</summary>
    public delegate int ProgressDelegate(float fraction, IntPtr data);

    public static class HydraNativeMethods
    {
        private static readonly object logLock = new object();
        private static FileStream logFile;
        private static Stream standardError;

        private static int cancelRequested;

        internal static int TryHard;

        /// <summary>The licence check. This stand-in has no licence: it always writes why and returns -2.</summary>
        public static int DaysLeft(byte[] message)
        {
            WriteText(message, "No licence was found. This copy is not licensed, so synchronizing is not available.");
            return -2;
        }

        /// <summary>Log entries go to the end of this file until CloseLogging.</summary>
        public static void InitLogging(string path)
        {
            lock (logLock)
            {
                CloseLogFile();
                try
                {
                    logFile = new FileStream(path, FileMode.Append, FileAccess.Write, FileShare.ReadWrite);
                }
                catch (Exception)
                {
                    logFile = null;   // entries then go to standard error
                }
            }
        }

        /// <summary>Appends UTF-8 text to the log file, or to standard error while no file is open.</summary>
        public static void LogString(byte[] utf8)
        {
            if (utf8 == null) return;
            lock (logLock)
            {
                Stream target = logFile;
                if (target == null)
                {
                    if (standardError == null) standardError = Console.OpenStandardError();
                    target = standardError;
                }
                target.Write(utf8, 0, utf8.Length);
                target.Flush();
            }
        }

        public static void CloseLogging()
        {
            lock (logLock)
            {
                CloseLogFile();
            }
        }

        /// <summary>1 asks a running Hydra2Main to stop; 0 clears the request.</summary>
        public static void CancelHydra(int flag)
        {
            Interlocked.Exchange(ref cancelRequested, flag != 0 ? 1 : 0);
        }

        /// <summary>Options for the next Hydra2Main. This stand-in uses only tryHard, which lowers the match threshold.</summary>
        public static void SetHydraGlobals(int chronoOrder, int levelAudio, int unused1, int tryHard, int unused2,
                                           int multiProcessors, int unused3)
        {
            TryHard = tryHard;
        }

        /// <summary>
        /// Places the camera clips against the masters (see DESIGN.md, Hydra protocol). 0 done, 3 cancelled,
        /// 1 bad input or unreadable audio (message in error), 2 results too large for their buffer.
        /// </summary>
        public static int Hydra2Main(byte[] input, byte[] results, byte[] logPath, ProgressDelegate progress, IntPtr user, byte[] error)
        {
            if (error != null) Array.Clear(error, 0, error.Length);
            if (results != null) Array.Clear(results, 0, results.Length);
            if (Cancelled) return 3;
            return HydraEngine.Run(input, results, progress, error, TryHard != 0);
        }

        internal static bool Cancelled
        {
            get { return Volatile.Read(ref cancelRequested) != 0; }
        }

        internal static void Log(string line)
        {
            LogString(Encoding.UTF8.GetBytes(line + "\n"));
        }

        /// <summary>Writes text as UTF-8 into buffer, never past its end (nor into half a character), NUL-padded.</summary>
        internal static void WriteText(byte[] buffer, string text)
        {
            if (buffer == null) return;
            byte[] bytes = Encoding.UTF8.GetBytes(text);
            int n = Math.Min(bytes.Length, buffer.Length);
            while (n > 0 && n < bytes.Length && (bytes[n] & 0xC0) == 0x80) n--;
            Array.Copy(bytes, buffer, n);
            Array.Clear(buffer, n, buffer.Length - n);
        }

        private static void CloseLogFile()
        {
            if (logFile != null)
            {
                logFile.Dispose();
                logFile = null;
            }
        }
    }
}
