/*
 * Tests the exchange with the native sync engine. A HydraProject's text is parsed back to check
 * the attributes the engine reads. A real Hydra2Main run on a synthetic master and an excerpt of
 * it must place both in one group, with the excerpt at the right frame. HydraResults is also fed
 * hand-written buffers, one NUL-padded and some malformed. NewProject and Sequence build the
 * settings that the first two tests share.
 */
using System;
using System.IO;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using DotNetWrappers;
using Xunit;

namespace DE.Tests
{
    public class HydraTests
    {
        [Fact]
        public void ProjectTextCarriesEverySequenceAsTheEngineReadsIt()
        {
            // The ampersand in the temp path checks that attribute values are escaped and come
            // back unchanged.
            HydraProject project = NewProject("/tmp/a & b");
            project.Add_Sequence(Sequence("m1", 10001, "/tmp/take1.wav_synctemp.wav", 300));
            // The angle brackets in the clip paths check escaping the same way; the clip is laid
            // right after the 300-frame master, from frame 301 to 451.
            FcpHydraSequence clip = Sequence("c1", 0, "/tmp/clip<1>.mov_synctemp.wav", 150);
            clip.ordinal = 1;
            clip.start = 301;
            clip.end = 451;
            clip.MediaFileName = "/tmp/clip<1>.mov";
            project.Add_Sequence(clip);

            XElement hydra = XElement.Parse(project.ToString());

            Assert.Equal("hydra", hydra.Name.LocalName);
            Assert.Equal("FCP_SEQUENCE", (string)hydra.Attribute("environment"));
            Assert.Equal("smel", (string)hydra.Attribute("algorithm"));
            // eventNTSC is left at its default false, and bool.ToString writes it capitalised.
            Assert.Equal("False", (string)hydra.Attribute("ntsc"));
            Assert.Equal(30, (int)hydra.Attribute("timebase"));
            Assert.Equal("/tmp/a & b", (string)hydra.Attribute("tempDirectory"));
            XElement[] sequences = hydra.Elements("sequence").ToArray();
            Assert.Equal(2, sequences.Length);
            Assert.Equal("10001", (string)sequences[0].Attribute("track"));
            Assert.Equal("0", (string)sequences[1].Attribute("track"));
            Assert.Equal("c1", (string)sequences[1].Attribute("uid"));
            Assert.Equal(1, (int)sequences[1].Attribute("ordinal"));
            Assert.Equal(301, (long)sequences[1].Attribute("start"));
            Assert.Equal(451, (long)sequences[1].Attribute("end"));
            Assert.Equal(150, (long)sequences[1].Attribute("out"));
            Assert.Equal("/tmp/clip<1>.mov_synctemp.wav", (string)sequences[1].Attribute("audio"));
            Assert.Equal("/tmp/clip<1>.mov", (string)sequences[1].Attribute("media"));
        }

        /// <summary>
        /// Sets only environment, algorithm, timebase 30 and the temp folder; eventNTSC stays
        /// false.
        /// </summary>
        private static HydraProject NewProject(string tempDirectory)
        {
            HydraProject project = new HydraProject();
            project._Environment = "FCP_SEQUENCE";
            project.algorithm = "smel";
            project.eventRateTimebase = 30;
            project.tempDirectory = tempDirectory;
            return project;
        }

        /// <summary>
        /// End and out are set to the length in frames, while start and in stay 0; the media file
        /// equals the audio file unless the caller changes it.
        /// </summary>
        private static FcpHydraSequence Sequence(string uid, long track, string audio, long frames)
        {
            FcpHydraSequence sequence = new FcpHydraSequence();
            sequence.UID = uid;
            sequence.trackIndex = track;
            sequence.end = frames;
            sequence._out = frames;
            sequence.eventRateTimebase = 30;
            sequence.AudioFileName = audio;
            sequence.MediaFileName = audio;
            return sequence;
        }

        [Fact]
        public void EngineReadsTheProjectTextAndPlacesTheClipInItsResults()
        {
            string folder = TestAudio.NewFolder();
            Random random = new Random(7);
            short[] master = new short[8000 * 20];
            // Twenty seconds at 8000 Hz, built from bursts of 400 random samples at random levels.
            // Each next burst starts 400 + Next(2400) samples later, which is 400 to 2799 samples.
            // The samples between bursts stay 0, and seed 7 gives the same signal on each run.
            for (int burst = 0; burst < master.Length; burst += 400 + random.Next(2400))
            {
                int level = random.Next(500, 12000);
                // Math.Min stops the last burst at the end of the array.
                for (int i = burst; i < Math.Min(master.Length, burst + 400); i++)
                {
                    master[i] = (short)random.Next(-level, level);
                }
            }
            string masterWav = Path.Combine(folder, "take1.wav");
            TestAudio.WriteWav(masterWav, master, 8000);
            string clipWav = Path.Combine(folder, "clip1.wav");
            // The clip is six seconds of the master starting at 5 s, which is sample 40000. At 30
            // frames per second that offset is 150 frames, the start checked at the end.
            TestAudio.WriteWav(clipWav, master.Skip(8000 * 5).Take(8000 * 6).ToArray(), 8000);
            HydraProject project = NewProject(folder);
            // Lengths in frames at 30 per second: the 20 s master gives 600 and the 6 s clip gives
            // 180.
            project.Add_Sequence(Sequence("m1", 10001, masterWav, 600));
            project.Add_Sequence(Sequence("c1", 0, clipWav, 180));
            // Fixed-size buffers that the native call writes into; the results text comes back
            // padded with NULs, which HydraResults trims.
            byte[] results = new byte[20480];
            byte[] error = new byte[1024];
            int progressCalls = 0;
            // Each call adds one plus the int read at the data pointer, so the check for 1 below
            // passes only for a single call that reads 0.
            ProgressDelegate progress = (fraction, data) => { progressCalls += 1 + Marshal.ReadInt32(data); return 0; };

            HydraNativeMethods.CancelHydra(0);
            // The project XML and the folder are passed as UTF-8 bytes; the error buffer is not
            // inspected.
            int code = HydraNativeMethods.Hydra2Main(Encoding.UTF8.GetBytes(project.ToString()), results, Encoding.UTF8.GetBytes(folder), progress, IntPtr.Zero, error);

            Assert.Equal(0, code);
            Assert.Equal(1, progressCalls);
            HydraResults parsed = new HydraResults(Encoding.UTF8.GetString(results));
            Assert.Equal(1, parsed.numEventGroups);
            HydraEvent masterEvent = parsed.eventGroupResults[0].eventResults.Single(e => e.UUID == "m1");
            HydraEvent clipEvent = parsed.eventGroupResults[0].eventResults.Single(e => e.UUID == "c1");
            // Start 0 for the master and 150 frames, give or take one, for the clip match the 5 s
            // offset at 30 frames per second.
            Assert.Equal(0L, masterEvent.start);
            Assert.InRange(clipEvent.start, 149L, 151L);
        }

        [Fact]
        public void ResultsAreReadFromTheNulPaddedBuffer()
        {
            // Two groups, the first holding two events; the 64 trailing NULs imitate the unused
            // end of the results buffer.
            string buffer = "<results><group><event uid=\"m1\" start=\"0\" slope=\"0.0005\" />"
                + "<event uid=\"c1\" start=\"450\" slope=\"0\" /></group>"
                + "<group><event uid=\"c2\" start=\"0\" slope=\"0\" /></group></results>" + new string('\0', 64);

            HydraResults results = new HydraResults(buffer);

            Assert.Equal(2, results.numEventGroups);
            Assert.Equal(2, results.eventGroupResults[0].numEvents);
            HydraEvent clip = results.eventGroupResults[0].eventResults[1];
            Assert.Equal("c1", clip.UUID);
            Assert.Equal(450L, clip.start);
            // The slope is parsed with the invariant culture, so a dot decimal reads the same
            // under any locale.
            Assert.Equal(0.0005, results.eventGroupResults[0].eventResults[0].slope);
            Assert.Equal("c2", results.eventGroupResults[1].eventResults[0].UUID);
        }

        [Fact]
        public void MalformedResultsThrow()
        {
            // A cut-off tag fails in XElement.Parse. A start that isn't a number parses as XML but
            // then fails in long.Parse, so only some Exception is asserted there.
            Assert.ThrowsAny<XmlException>(() => new HydraResults("<results><group><event uid=\"c1\""));
            Assert.ThrowsAny<Exception>(() => new HydraResults("<results><group><event uid=\"c1\" start=\"later\" slope=\"0\" /></group></results>"));
        }
    }
}
