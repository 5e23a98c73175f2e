/*
 * Checks that SliceTable uses the short slice name while a clip overlaps one master, and switches
 * every row, earlier ones too, to the long name once a second master is added.
 */
using System;
using Xunit;

namespace DE.Tests
{
    public class SliceTableTests
    {
        [Fact]
        public void OneMasterUsesTheShortNameAndSeveralUseTheLongOne()
        {
            SliceTable slices = new SliceTable();
            slices.AddDataRow(0, "clip.mov", "take1.wav", 10.0, 20.0, "clip.wav", "clip_mov_from_take1.wav");
            Assert.False((bool)slices.Rows[0]["UseLongName"]);

            slices.AddDataRow(2, "clip.mov", "take2.wav", 10.0, 20.0, "clip.wav", "clip_mov_from_take2.wav");
            Assert.True((bool)slices.Rows[0]["UseLongName"]);
            Assert.True((bool)slices.Rows[1]["UseLongName"]);
            // The column types come from SliceTable's constructor, so MasterClip unboxes as int
            // and EndTime as double.
            Assert.Equal(2, (int)slices.Rows[1]["MasterClip"]);
            Assert.Equal(20.0, (double)slices.Rows[1]["EndTime"]);
        }
    }
}
