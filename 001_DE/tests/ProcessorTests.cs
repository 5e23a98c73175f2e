/*
 * Checks that constructing a DualEyesProcessor with output mode 2 creates the chosen output
 * folder, with a subfolder named after the project inside it.
 */
using System;
using System.ComponentModel;
using System.IO;
using Xunit;

namespace DE.Tests
{
    public class ProcessorTests
    {
        [Fact]
        public void OwnOutputFolderIsCreatedWithTheProjectsFolderInIt()
        {
            string folder = TestAudio.NewFolder();
            string output = Path.Combine(folder, "out");
            FileTable project = new FileTable();
            project.Rows.Add(true, "A", Path.Combine(folder, "take1.wav"), "", "");
            project.Rows.Add(true, "V", Path.Combine(folder, "clip1.mov"), "", "");
            ProgramOptions options = new ProgramOptions();
            // Mode 2 takes the folder from OutputDirectoryString; it doesn't exist yet, so the
            // constructor must create both levels.
            options.OutputDirectoryFlag = 2;
            options.OutputDirectoryString = output;
            options.ProjectName = Path.Combine(folder, "shoot");

            new DualEyesProcessor(new BackgroundWorker(), project, options, options.ProjectName);

            // Only the last part of the project name, shoot, is used for the subfolder.
            Assert.True(Directory.Exists(Path.Combine(output, "shoot")));
        }
    }
}
