using System;
using System.Data;

namespace DE
{
    /// <summary>
    /// The slices cut for one camera clip, one row for each master recording that the clip
    /// overlaps.
    /// </summary>
    public class SliceTable : DataTable
    {
        public SliceTable()
        {
            Columns.Add("MasterClip", typeof(Int32));
            Columns.Add("StartTime", typeof(double));
            Columns.Add("EndTime", typeof(double));
            Columns.Add("ShortName", typeof(string));
            Columns.Add("LongName", typeof(string));
            Columns.Add("UseLongName", typeof(bool));
        }

        /// <summary>
        /// The short name is the same for every master that one clip overlaps, so as soon as the
        /// table holds more than one row every row uses the long name.
        /// </summary>
        public void AddDataRow(int masterClip, string fileName, string masterFileName, double startTime, double endTime, string shortName, string longName)
        {
            Rows.Add(masterClip, startTime, endTime, shortName, longName, false);
            foreach (DataRow row in Rows)
            {
                row["UseLongName"] = Rows.Count > 1;
            }
        }
    }
}
