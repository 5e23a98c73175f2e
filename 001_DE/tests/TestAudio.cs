/*
 * Each test gets a fresh folder under the system temp path, and WAV files are written there and
 * read back. WriteWav always emits the fixed 44-byte mono 16-bit header. ReadWav accepts any chunk
 * layout: it skips chunks until the data chunk and takes all of it as samples.
 */
using System;
using System.IO;
using System.Text;

namespace DE.Tests
{
    /// <summary>
    /// Writes and reads 16-bit PCM WAV files for the tests, and gives each test a folder of its own.
    /// </summary>
    static class TestAudio
    {
        public static string NewFolder()
        {
            // The GUID in "N" form (32 hex digits) keeps parallel tests apart; the folder is never
            // deleted here.
            string folder = Path.Combine(Path.GetTempPath(), "DE.Tests", Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(folder);
            return folder;
        }

        public static void WriteWav(string path, short[] samples, int sampleRate)
        {
            using (BinaryWriter writer = new BinaryWriter(File.Create(path)))
            {
                writer.Write(Encoding.ASCII.GetBytes("RIFF"));
                // The RIFF size counts all bytes after this field: 36 header bytes plus 2 per
                // sample, so 100 samples give 236.
                writer.Write(36 + samples.Length * 2);
                writer.Write(Encoding.ASCII.GetBytes("WAVEfmt "));
                // The fmt body is 16 bytes: PCM (1), one channel, rate, byte rate, block align,
                // bits.
                writer.Write(16);
                writer.Write((short)1);
                writer.Write((short)1);
                writer.Write(sampleRate);
                // Byte rate is rate times 2 bytes per mono frame, e.g. 48000 Hz gives 96000.
                writer.Write(sampleRate * 2);
                writer.Write((short)2);
                writer.Write((short)16);
                writer.Write(Encoding.ASCII.GetBytes("data"));
                writer.Write(samples.Length * 2);
                foreach (short sample in samples)
                {
                    writer.Write(sample);
                }
            }
        }

        /// <summary>
        /// The samples of a mono 16-bit WAV, found by walking its chunks.
        /// </summary>
        public static short[] ReadWav(string path)
        {
            using (BinaryReader reader = new BinaryReader(File.OpenRead(path)))
            {
                // Skips the RIFF id, size and "WAVE" without checking them.
                reader.ReadBytes(12);
                // The loop only exits at a data chunk. With none, ReadInt32 hits the end and
                // throws EndOfStreamException.
                while (true)
                {
                    string id = Encoding.ASCII.GetString(reader.ReadBytes(4));
                    int size = reader.ReadInt32();
                    if (id != "data")
                    {
                        // Chunks are padded to even length, so size 5 skips 6 bytes.
                        reader.ReadBytes(size + (size & 1));
                        continue;
                    }
                    // An odd trailing byte is dropped. Stereo data would come back interleaved as
                    // one array.
                    short[] samples = new short[size / 2];
                    for (int i = 0; i < samples.Length; i++)
                    {
                        samples[i] = reader.ReadInt16();
                    }
                    return samples;
                }
            }
        }
    }
}
