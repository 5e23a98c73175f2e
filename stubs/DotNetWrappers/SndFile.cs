// Stand-in for the Windows libsndfile wrapper: every call is handed on to the real libsndfile.so.1.
using System;
using System.IO;
using System.Runtime.InteropServices;
using System.Text;

namespace DotNetWrappers
{
    [StructLayout(LayoutKind.Sequential)]
    public struct SF_INFO
    {
        public long frames;
        public int samplerate;
        public int channels;
        public int format;
        public int sections;
        public int seekable;
    }

    public static class Constants
    {
        public const int SFM_READ = 0x10;
    }

    [StructLayout(LayoutKind.Sequential)]
    internal struct SF_FORMAT_INFO
    {
        public int format;
        public IntPtr name;
        public IntPtr extension;
    }

    public static class SFNativeMethods
    {
        private const string Lib = "libsndfile.so.1";

        public const int SFM_READ = Constants.SFM_READ;
        internal const int SFM_WRITE = 0x20;

        internal const int SF_FORMAT_WAV = 0x010000;
        internal const int SF_FORMAT_AIFF = 0x020000;
        internal const int SF_FORMAT_PCM_16 = 0x0002;
        internal const int SF_FORMAT_SUBMASK = 0x0000FFFF;
        internal const int SF_FORMAT_TYPEMASK = 0x0FFF0000;

        internal const int SFC_SET_NORM_DOUBLE = 0x1012;
        internal const int SFC_GET_FORMAT_MAJOR_COUNT = 0x1030;
        internal const int SFC_GET_FORMAT_MAJOR = 0x1031;

        internal const int SEEK_SET = 0;

        [DllImport(Lib, EntryPoint = "sf_open")]
        private static extern IntPtr sf_open(byte[] path, int mode, ref SF_INFO info);

        [DllImport(Lib, EntryPoint = "sf_close")]
        private static extern int sf_close(IntPtr sndfile);

        [DllImport(Lib, EntryPoint = "sf_readf_float")]
        internal static extern long readf_float(IntPtr sndfile, float[] ptr, long frames);

        [DllImport(Lib, EntryPoint = "sf_readf_double")]
        internal static extern unsafe long readf_double(IntPtr sndfile, double* ptr, long frames);

        [DllImport(Lib, EntryPoint = "sf_writef_double")]
        internal static extern unsafe long writef_double(IntPtr sndfile, double* ptr, long frames);

        [DllImport(Lib, EntryPoint = "sf_seek")]
        internal static extern long seek(IntPtr sndfile, long frames, int whence);

        [DllImport(Lib, EntryPoint = "sf_command")]
        internal static extern int command(IntPtr sndfile, int cmd, IntPtr data, int datasize);

        [DllImport(Lib, EntryPoint = "sf_command")]
        internal static extern int command(IntPtr sndfile, int cmd, ref int data, int datasize);

        [DllImport(Lib, EntryPoint = "sf_command")]
        internal static extern int command(IntPtr sndfile, int cmd, ref SF_FORMAT_INFO data, int datasize);

        [DllImport(Lib, EntryPoint = "sf_format_check")]
        internal static extern int format_check(ref SF_INFO info);

        /// <summary>Opens path (passed to sf_open as NUL-terminated UTF-8); IntPtr.Zero when it is no sound file.</summary>
        public static IntPtr wchar_open(string path, int mode, ref SF_INFO info)
        {
            // libsndfile's own sf_wchar_open, which exists only on Windows builds, takes a
            // wide-character path; this stub instead encodes the path as UTF-8 and calls the
            // ordinary sf_open, so the wchar name does not mean a wide string is passed.
            return sf_open(Utf8Path(path), mode, ref info);
        }

        public static int close(IntPtr sndfile)
        {
            return sf_close(sndfile);
        }

        internal static byte[] Utf8Path(string path)
        {
            byte[] text = Encoding.UTF8.GetBytes(path);
            byte[] result = new byte[text.Length + 1];
            Array.Copy(text, result, text.Length);
            return result;
        }

        /// <summary>Turns libsndfile's scaling of doubles on or off for one handle.</summary>
        internal static void SetNormDouble(IntPtr sndfile, bool on)
        {
            command(sndfile, SFC_SET_NORM_DOUBLE, IntPtr.Zero, on ? 1 : 0);
        }

        /// <summary>The major format libsndfile gives to a file name's extension, 0 when none does.</summary>
        internal static int MajorFormatForExtension(string fileName)
        {
            string ext = Path.GetExtension(fileName).TrimStart('.').ToLowerInvariant();
            if (ext == "wav") return SF_FORMAT_WAV;
            if (ext == "aif" || ext == "aiff") return SF_FORMAT_AIFF;
            if (ext.Length == 0) return 0;

            int count = 0;
            command(IntPtr.Zero, SFC_GET_FORMAT_MAJOR_COUNT, ref count, sizeof(int));
            for (int i = 0; i < count; i++)
            {
                SF_FORMAT_INFO fi = new SF_FORMAT_INFO();
                fi.format = i;
                if (command(IntPtr.Zero, SFC_GET_FORMAT_MAJOR, ref fi, Marshal.SizeOf(typeof(SF_FORMAT_INFO))) != 0)
                    continue;
                string known = Marshal.PtrToStringAnsi(fi.extension);
                if (known != null && known.ToLowerInvariant() == ext)
                    return fi.format & SF_FORMAT_TYPEMASK;
            }
            return 0;
        }
    }
}
