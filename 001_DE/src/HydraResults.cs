using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml.Linq;

namespace DE
{
    /// <summary>
    /// One file's place on its group's timeline: start in frames at the input's timebase, and its
    /// clock drift against the group.
    /// </summary>
    public class HydraEvent
    {
        public string UUID;
        public long start;
        public double slope;
    }

    /// <summary>
    /// A set of files that lie on one timeline.
    /// </summary>
    public class HydraEventGroup
    {
        public List<HydraEvent> eventResults = new List<HydraEvent>();

        public int numEvents
        {
            get { return eventResults.Count; }
        }
    }

    /// <summary>
    /// Hydra2Main's results buffer, parsed. The buffer is NUL-padded, so trailing NULs are
    /// ignored; malformed text throws.
    /// </summary>
    public class HydraResults
    {
        public List<HydraEventGroup> eventGroupResults = new List<HydraEventGroup>();

        public int numEventGroups
        {
            get { return eventGroupResults.Count; }
        }

        public HydraResults(string results)
        {
            XElement root = XElement.Parse(results.TrimEnd('\0'));
            foreach (XElement groupElement in root.Elements("group"))
            {
                HydraEventGroup group = new HydraEventGroup();
                foreach (XElement eventElement in groupElement.Elements("event"))
                {
                    HydraEvent hydraEvent = new HydraEvent();
                    hydraEvent.UUID = (string)eventElement.Attribute("uid");
                    hydraEvent.start = long.Parse((string)eventElement.Attribute("start"), CultureInfo.InvariantCulture);
                    hydraEvent.slope = double.Parse((string)eventElement.Attribute("slope"), CultureInfo.InvariantCulture);
                    group.eventResults.Add(hydraEvent);
                }
                eventGroupResults.Add(group);
            }
        }
    }
}
