using System;
using System.Linq;
using System.Xml;
using System.Xml.Linq;
using Xunit;

namespace DE.Tests
{
    public class HydraTests
    {
        [Fact]
        public void ProjectTextCarriesEverySequenceAsTheEngineReadsIt()
        {
            HydraProject project = new HydraProject();
            project._Environment = "FCP_SEQUENCE";
            project.algorithm = "smel";
            project.eventNTSC = false;
            project.eventRateTimebase = 30;
            project.tempDirectory = "/tmp/a & b";
            FcpHydraSequence master = new FcpHydraSequence();
            master.UID = "m1";
            master.trackIndex = 10001;
            master.start = 0;
            master.end = 300;
            master._out = 300;
            master.eventRateTimebase = 30;
            master.AudioFileName = "/tmp/take1.wav_synctemp.wav";
            master.MediaFileName = "/tmp/take1.wav";
            project.Add_Sequence(master);
            FcpHydraSequence clip = new FcpHydraSequence();
            clip.UID = "c1";
            clip.ordinal = 1;
            clip.start = 301;
            clip.end = 451;
            clip._in = 0;
            clip._out = 150;
            clip.eventRateTimebase = 30;
            clip.AudioFileName = "/tmp/clip<1>.mov_synctemp.wav";
            clip.MediaFileName = "/tmp/clip<1>.mov";
            project.Add_Sequence(clip);

            XElement hydra = XElement.Parse(project.ToString());

            Assert.Equal("hydra", hydra.Name.LocalName);
            Assert.Equal("FCP_SEQUENCE", (string)hydra.Attribute("environment"));
            Assert.Equal("smel", (string)hydra.Attribute("algorithm"));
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

        [Fact]
        public void ResultsAreReadFromTheNulPaddedBuffer()
        {
            string buffer = "<results><group><event uid=\"m1\" start=\"0\" slope=\"0.0005\" />"
                + "<event uid=\"c1\" start=\"450\" slope=\"0\" /></group>"
                + "<group><event uid=\"c2\" start=\"0\" slope=\"0\" /></group></results>" + new string('\0', 64);

            HydraResults results = new HydraResults(buffer);

            Assert.Equal(2, results.numEventGroups);
            Assert.Equal(2, results.eventGroupResults[0].numEvents);
            HydraEvent clip = results.eventGroupResults[0].eventResults[1];
            Assert.Equal("c1", clip.UUID);
            Assert.Equal(450L, clip.start);
            Assert.Equal(0.0005, results.eventGroupResults[0].eventResults[0].slope);
            Assert.Equal("c2", results.eventGroupResults[1].eventResults[0].UUID);
        }

        [Fact]
        public void MalformedResultsThrow()
        {
            Assert.ThrowsAny<XmlException>(() => new HydraResults("<results><group><event uid=\"c1\""));
            Assert.ThrowsAny<Exception>(() => new HydraResults("<results><group><event uid=\"c1\" start=\"later\" slope=\"0\" /></group></results>"));
        }
    }
}
