/*
 * Checks FileTable's project file and list handling. A saved table must reload into a table that
 * already has rows, giving the same rows in the same order. A load that fails must leave the rows
 * untouched. Add_File must type files by their sound content or compressed-audio extension, and
 * Remove_File must drop rows by position.
 */
using System;
using System.Data;
using System.IO;
using Xunit;

namespace DE.Tests
{
    public class FileTableTests
    {
        [Fact]
        public void SavedProjectLoadsTheSameRows()
        {
            string folder = TestAudio.NewFolder();
            string project = Path.Combine(folder, "shoot.xml");
            FileTable saved = new FileTable();
            saved.Rows.Add(true, "A", Path.Combine(folder, "take1.wav"), "", "");
            // The second row has non-default values in every column, including the failed-file
            // type VW, so the whole row is checked to come back unchanged.
            saved.Rows.Add(false, "VW", Path.Combine(folder, "clip1.mov"), "Could not sync", "W");
            saved.saveFile(project);

            FileTable loaded = new FileTable();
            // A stale row added before loading must be gone afterwards, since loadFile clears the
            // table before importing.
            loaded.Rows.Add(true, "V", "left over", "", "");
            loaded.loadFile(project);

            Assert.Equal(2, loaded.Rows.Count);
            for (int row = 0; row < 2; row++)
            {
                Assert.Equal(saved.Rows[row].ItemArray, loaded.Rows[row].ItemArray);
            }
        }

        [Fact]
        public void LoadingAFileThatIsNoProjectThrowsAndKeepsTheRows()
        {
            string folder = TestAudio.NewFolder();
            string notAProject = Path.Combine(folder, "notes.xml");
            File.WriteAllText(notAProject, "not xml at all");
            FileTable table = new FileTable();
            table.Rows.Add(true, "V", "clip1.mov", "", "");

            // Both a file that isn't XML and a file that doesn't exist must throw while being read
            // into the separate table, before Clear runs.
            Assert.ThrowsAny<Exception>(() => table.loadFile(notAProject));
            Assert.ThrowsAny<Exception>(() => table.loadFile(Path.Combine(folder, "missing.xml")));
            // The row added before the failed loads is still there, because the table bound to the
            // window is only touched after a successful read.
            Assert.Equal(1, table.Rows.Count);
        }

        [Fact]
        public void AddedFilesAreTypedBySoundAndRemovedByIndex()
        {
            string folder = TestAudio.NewFolder();
            string wav = Path.Combine(folder, "take1.wav");
            // One second of silence at 8000 Hz is still sound data, so this WAV must type as A.
            TestAudio.WriteWav(wav, new short[8000], 8000);
            string video = Path.Combine(folder, "clip1.mov");
            File.WriteAllText(video, "no sound here");
            string mp3 = Path.Combine(folder, "song.MP3");
            // This file holds no audio at all, so only its extension, in upper case here, can make
            // it type as A.
            File.WriteAllText(mp3, "compressed");

            FileTable table = new FileTable();
            table.Add_File(wav);
            table.Add_File(video);
            table.Add_File(mp3);

            Assert.Equal(new object[] { true, "A", wav, "", "" }, table.Rows[0].ItemArray);
            Assert.Equal("V", table.Rows[1]["FileType"]);
            Assert.Equal("A", table.Rows[2]["FileType"]);

            // Removing index 1 shifts the MP3 row from index 2 down to index 1.
            table.Remove_File(1);
            Assert.Equal(2, table.Rows.Count);
            Assert.Equal(wav, table.Rows[0]["FileName"]);
            Assert.Equal(mp3, table.Rows[1]["FileName"]);
        }
    }
}
