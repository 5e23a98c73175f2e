/*
 * Checks the report written by dualEyesReporter. Synced entries come first, in the order added,
 * and unsynced ones follow under their own headers. Each line gives the short names before the
 * full paths, and the summary counts both kinds.
 */
using System;
using System.IO;
using Xunit;

namespace DE.Tests
{
    public class ReporterTests
    {
        [Fact]
        public void ReportListsSyncedAndUnsyncedFilesAndCountsThem()
        {
            string folder = TestAudio.NewFolder();
            string report = Path.Combine(folder, "shoot" + Properties.Resources.ReportExtension);
            string clip1 = Path.Combine(folder, "clip1.mov");
            string slice1 = Path.Combine(folder, "clip1.wav");
            string clip2 = Path.Combine(folder, "clip2.mov");
            dualEyesReporter reporter = new dualEyesReporter(report);
            reporter.addSyncEntry(clip1, slice1, true);
            // An unsynced entry has no slice, so its line holds only the clip's name and path.
            reporter.addSyncEntry(clip2, "", false);
            // One clip may be synced more than once, one entry for each slice, and each entry
            // counts as a produced clip.
            reporter.addSyncEntry(clip1, Path.Combine(folder, "clip1_mov_from_take2.wav"), true);

            reporter.writeReportToFile();

            string[] lines = File.ReadAllLines(report);
            Assert.Equal(new string[] {
                Properties.Resources.ReportSyncedTitleString,
                "clip1.mov,clip1.wav," + clip1 + "," + slice1,
                "clip1.mov,clip1_mov_from_take2.wav," + clip1 + "," + Path.Combine(folder, "clip1_mov_from_take2.wav"),
                "---Unsynced Files---",
                Properties.Resources.ReportUnsyncedTitleString,
                "clip2.mov," + clip2 }, lines);
            reportSummary summary = reporter.generateSummary();
            Assert.Equal(2, summary.syncedFiles);
            Assert.Equal(1, summary.unsyncedFiles);
            // The summary string separates its two lines with a bare \n, not the platform newline.
            Assert.Equal("Report File: " + report + "\nClips Produced: 2   Unsynced Files: 1", reporter.generateSummaryString());
        }
    }
}
