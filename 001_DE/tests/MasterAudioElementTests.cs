/*
 * Checks MasterAudioElement.subclip on a one-second master of constant samples that sits from 10 s
 * to 11 s. A span that only partly overlaps the master must write a slice padded with silence to
 * the span's full length. A span that merely touches the master must return false and write no
 * file.
 */
using System;
using System.IO;
using System.Linq;
using Xunit;

namespace DE.Tests
{
    public class MasterAudioElementTests
    {
        private static MasterAudioElement MasterOfOneSecond(string folder)
        {
            MasterAudioElement master = new MasterAudioElement();
            master.audioFileName = Path.Combine(folder, "take1.wav");
            TestAudio.WriteWav(master.audioFileName, Enumerable.Repeat((short)1000, 8000).ToArray(), 8000);
            master.start = 10.0;
            master.stop = 11.0;
            return master;
        }

        [Fact]
        public void SpanStartingBeforeTheMasterIsPaddedWithSilenceToItsDuration()
        {
            string folder = TestAudio.NewFolder();
            MasterAudioElement master = MasterOfOneSecond(folder);
            string slice = Path.Combine(folder, "clip1.wav");

            // 9.5 to 11.5 s is two seconds, so 16000 samples at 8000 Hz: 4000 silent ones before
            // the master, its 8000, then 4000 silent ones after it.
            Assert.True(master.subclip(9.5, 11.5, slice, 1));

            short[] samples = TestAudio.ReadWav(slice);
            Assert.Equal(16000, samples.Length);
            Assert.All(samples.Take(4000), s => Assert.Equal(0, s));
            Assert.All(samples.Skip(4000).Take(8000), s => Assert.Equal(1000, s));
            Assert.All(samples.Skip(12000), s => Assert.Equal(0, s));
        }

        [Fact]
        public void SpanThatMissesTheMasterWritesNothing()
        {
            string folder = TestAudio.NewFolder();
            MasterAudioElement master = MasterOfOneSecond(folder);
            string slice = Path.Combine(folder, "clip1.wav");

            // Spans that meet the master only at its end, 11 s, or at its start, 10 s, count as
            // missing it.
            Assert.False(master.subclip(11.0, 12.0, slice, 1));
            Assert.False(master.subclip(8.0, 10.0, slice, 1));
            Assert.False(File.Exists(slice));
        }
    }
}
