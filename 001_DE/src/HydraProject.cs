/*
 * Builds the XML text handed to the sync engine. HydraProject holds the settings for the whole run
 * and a list of FcpHydraSequence entries, one for each file; ToString writes a hydra element with
 * those settings as attributes and one sequence child for each entry. Neither class computes
 * anything: the caller fills every field, then calls ToString once all sequences are added.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;

namespace DE
{
    /// <summary>
    /// One file laid on a track of the sequence handed to Hydra. Track 10001 holds the recorded
    /// audio, track 0 the camera clips; start, end, in and out are frames at eventRateTimebase.
    /// </summary>
    public class FcpHydraSequence
    {
        public string UID;
        public long trackIndex;
        public int ordinal;
        public long start;
        public long end;
        public long _in;
        public long _out;
        public long subclipIn;
        public long subclipOut;
        public int numMarkers;
        public bool eventNTSC;
        public int eventRateTimebase;
        public string AudioFileName;
        public string MediaFileName;

        /// <summary>
        /// Every string field must be set first, as XAttribute rejects a null value; numbers are
        /// written by XAttribute in invariant form, while the boolean goes through ToString and so
        /// reads True or False.
        /// </summary>
        public XElement ToXml()
        {
            return new XElement("sequence",
                new XAttribute("uid", UID),
                new XAttribute("track", trackIndex),
                new XAttribute("ordinal", ordinal),
                new XAttribute("start", start),
                new XAttribute("end", end),
                new XAttribute("in", _in),
                new XAttribute("out", _out),
                new XAttribute("subclipIn", subclipIn),
                new XAttribute("subclipOut", subclipOut),
                new XAttribute("markers", numMarkers),
                new XAttribute("ntsc", eventNTSC.ToString()),
                new XAttribute("timebase", eventRateTimebase),
                new XAttribute("audio", AudioFileName),
                new XAttribute("media", MediaFileName));
        }
    }

    /// <summary>
    /// The input of Hydra2Main: its ToString() gives the UTF-8 XML that the engine reads.
    /// </summary>
    public class HydraProject
    {
        public string _Environment;
        public string algorithm;
        public bool eventNTSC;
        public int eventRateTimebase;
        public string tempDirectory;

        /// <summary>
        /// Private, so entries can only be appended through Add_Sequence, and ToString writes them
        /// in that order.
        /// </summary>
        private List<FcpHydraSequence> sequences = new List<FcpHydraSequence>();

        public void Add_Sequence(FcpHydraSequence sequence)
        {
            sequences.Add(sequence);
        }

        public override string ToString()
        {
            XElement hydra = new XElement("hydra",
                new XAttribute("environment", _Environment),
                new XAttribute("algorithm", algorithm),
                new XAttribute("ntsc", eventNTSC.ToString()),
                new XAttribute("timebase", eventRateTimebase),
                new XAttribute("tempDirectory", tempDirectory));
            foreach (FcpHydraSequence sequence in sequences)
            {
                hydra.Add(sequence.ToXml());
            }
            // XElement.ToString escapes characters such as & and < in attribute values, so temp
            // folders and file paths that contain them reach the engine intact.
            return hydra.ToString();
        }
    }
}
