/*
 * Supplies logging to a native log sink, a reporter that collects per-file sync and extraction
 * outcomes, and helpers for media/audio files and clip timing. Every log message goes through
 * LogString, which timestamps it and hands UTF-8 bytes to HydraNativeMethods.LogString. The
 * reporter is built with a report path, filled through addSyncEntry and addExtractionEntry, and
 * then either summarised in memory or written out by writeReportToFile, which is the only place
 * the report file is created. MasterAudioElement maps an absolute time range onto its own
 * start/stop span and slices its audio with leading padding, while DualEyesHelpers probes files
 * through the libsndfile wrapper.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Text;
using DE.Properties;

using DotNetWrappers;

namespace DE
{
    public static class Logging
    {
        public static void LogString(string stringToLog)
        {
            // Each message gets the current time in the culture's short time format, a colon, the
            // message and a trailing newline, so callers never add their own line breaks.
            string sourceString = DateTime.Now.ToShortTimeString() + ":" + stringToLog + "\n";
            byte[] stringBytes = Encoding.UTF8.GetBytes(sourceString);
            // UTF-8 encoding keeps non-ASCII file names intact as multibyte sequences in the
            // native log.
            HydraNativeMethods.LogString(stringBytes);
        }

        /// <summary>
        /// Logs the path, then always attempts the size and header dump even when the existence
        /// check fails.
        /// </summary>
        public static void LogAudioFileInfo(string filename)
        {
            DE.Logging.LogString("AudioFile" + filename);
            if (!File.Exists(filename)){
                DE.Logging.LogString(filename + " not found");
            }
            try
            {
                System.IO.FileInfo fi = new System.IO.FileInfo(filename);
                // FileInfo.Length throws FileNotFoundException for a missing file, so a missing
                // file logs "not found" followed by the catch block's error lines.
                DE.Logging.LogString("FileSize :" + fi.Length );
                SF_INFO sfinfo = new SF_INFO();
                // The open call fills sfinfo with the file's header fields; the handle is closed
                // right away because only those fields are logged.
                IntPtr file = SFNativeMethods.wchar_open(filename, SFNativeMethods.SFM_READ, ref sfinfo);
                SFNativeMethods.close(file);
                DE.Logging.LogString("Channels:" + sfinfo.channels );
                DE.Logging.LogString("Sample Rate:" + sfinfo.samplerate);
                DE.Logging.LogString("Format:" + sfinfo.format);
                // The empty string becomes a blank line after the timestamp, separating
                // consecutive file dumps.
                DE.Logging.LogString("");
            }
            catch (System.Exception excep)
            {
                DE.Logging.LogString("Error writing File Info for" + filename);
                DE.Logging.LogString(excep.Message );
            }
        }

        /// <summary>
        /// Same pattern as LogAudioFileInfo without the libsndfile header probe, so it works for
        /// any file type.
        /// </summary>
        public static void LogFileInfo(string filename)
        {
            DE.Logging.LogString("File" + filename);
            if (!File.Exists(filename))
            {
                DE.Logging.LogString(filename + " not found");
            }
            try
            {
                System.IO.FileInfo fi = new System.IO.FileInfo(filename);
                DE.Logging.LogString("FileSize :" + fi.Length);
                DE.Logging.LogString("");
            }
            catch (System.Exception excep)
            {
                DE.Logging.LogString("Could not log file info for " + filename);
                DE.Logging.LogString(excep.Message);
            }
        }



        /// <summary>
        /// Writes one line per option between fixed start and end markers, so a run's settings can
        /// be found as a block in the log.
        /// </summary>
        public static void LogOptions(ProgramOptions userOptions)
        {
            DE.Logging.LogString("----Options---");
            DE.Logging.LogString("Level Audio:" + userOptions.LevelAudio);
            DE.Logging.LogString("Replace Audio:" + userOptions.ReplaceAudio);
            DE.Logging.LogString("Try Hard:" + userOptions.TryHard);
            DE.Logging.LogString("User Existing Temp:" + userOptions.UsingExistingTemp);
            DE.Logging.LogString("Correct Drift:" + userOptions.CorrectDrift);
            DE.Logging.LogString("Alpha order = Chrono order:" + userOptions.ChronoOrder);
            DE.Logging.LogString("Output Behavior :" + userOptions.OutputDirectoryFlag);
            DE.Logging.LogString("Output Directory:" + userOptions.OutputDirectoryString);
            DE.Logging.LogString("----End Options---");
        }
    }

    /// <summary>
    /// One record per media file passed through audio extraction; only addExtractionEntry in this
    /// file creates them.
    /// </summary>
    public class AudioExtractionSummaryEntry
    {
        public string mediaFilename;
        public string outputFilename;
        public bool resampled;
        public bool failed;
        public bool skipped;
        public bool MP3;
        public bool hasExtracted;

        public AudioExtractionSummaryEntry()
        {
            mediaFilename = "";
            outputFilename = "";
            // These true defaults only survive on entries built directly, because
            // addExtractionEntry overwrites every flag and both names.
            resampled = true;
            failed = true;
            skipped = true;
            MP3 = true;
            hasExtracted = true;
        }
    }

    public class SyncSummaryEntry
    {
        public string mediaFilename;
        public string outputFilename;
        /// <summary>
        /// Decides whether an entry counts and is reported as synced or unsynced.
        /// </summary>
        public bool slicedFiles;

        public SyncSummaryEntry()
        {
            mediaFilename = "";
            outputFilename = "";
            slicedFiles = false;
        }
    }

    /// <summary>
    /// Collects sync and extraction records in memory and turns the sync records into counts or a
    /// comma-separated report file.
    /// </summary>
    class dualEyesReporter
    {
        /// <summary>
        /// Stays null until writeReportToFile runs, and remains set after the stream is closed.
        /// </summary>
        System.IO.StreamWriter reportFile;

        private string internalFilename;
        private bool validFile;

        private string reportString;
        private List<AudioExtractionSummaryEntry> extractionSummary;
        private List<SyncSummaryEntry> syncSummary;

        /// <summary>
        /// True only once writeReportToFile has created the stream, since the constructor sets
        /// validFile but never reportFile.
        /// </summary>
        public bool isValidFile
        {
            get { return ((reportFile != null) && (validFile)); }
        }

      
        /// <summary>
        /// Counts sync entries only, ignoring extraction entries; for example three entries with
        /// two having slicedFiles true give syncedFiles 2 and unsyncedFiles 1.
        /// </summary>
        public reportSummary generateSummary()
        {
            reportSummary executiveSummary = new reportSummary();

            executiveSummary.syncedFiles = 0;
            executiveSummary.unsyncedFiles = 0;
            executiveSummary.reportFileName = internalFilename;
            
            foreach (SyncSummaryEntry e in syncSummary)
            {
                if (e.slicedFiles)
                {
                    executiveSummary.syncedFiles++;
                }
                else
                {
                    executiveSummary.unsyncedFiles++;
                }
            }

            return executiveSummary;
        }

        public string generateSummaryString()
        {
            reportSummary executiveSummary = generateSummary();
            // With those counts the text reads "Report File: <path>", a newline, then "Clips
            // Produced: 2   Unsynced Files: 1".
            string reportString = "Report File: " + executiveSummary.reportFileName + "\nClips Produced: "
                + executiveSummary.syncedFiles.ToString() + "   Unsynced Files: " +
                executiveSummary.unsyncedFiles.ToString();            
            return reportString;
        }

        public void addExtractionEntry(string mediaFilename, string outputFilename,
            bool success,bool isMP3, bool hasResampled, bool hasSkipped, bool hasExtracted)
        {
            AudioExtractionSummaryEntry newEntry = new AudioExtractionSummaryEntry();
            newEntry.mediaFilename = mediaFilename;
            newEntry.outputFilename = outputFilename;
            // The success flag is stored inverted, so failed is true when the extraction did not
            // succeed.
            newEntry.failed = !success;
            newEntry.MP3 = isMP3;
            newEntry.resampled = hasResampled;
            newEntry.skipped = hasSkipped;
            newEntry.hasExtracted = hasExtracted;
            extractionSummary.Add(newEntry);
        }

        public void addSyncEntry(string mediaFilename, string outputFilename,
            bool success)
        {
            SyncSummaryEntry newEntry = new SyncSummaryEntry();
            newEntry.mediaFilename = mediaFilename;
            newEntry.outputFilename = outputFilename;
            newEntry.slicedFiles = success;
            syncSummary.Add(newEntry);
        }

        /// <summary>
        /// Only records the path; no file is opened or created until writeReportToFile.
        /// </summary>
        public dualEyesReporter(string filename)
        {
            extractionSummary = new List<AudioExtractionSummaryEntry>();
            syncSummary = new List<SyncSummaryEntry>();
            try
            {
                internalFilename = filename;
                validFile = true;
            }
            catch (Exception)
            {
                validFile = false;
            }
        }

        /// <summary>
        /// Builds both sections in memory first, then writes the synced section, a fixed separator
        /// line, and the unsynced section; StreamWriter replaces any existing file at the path.
        /// </summary>
        public void writeReportToFile()
        {
            string synced = Resources.ReportSyncedTitleString + "\n";
            string unsynced = Resources.ReportUnsyncedTitleString + "\n";


            reportFile = new System.IO.StreamWriter(internalFilename);
            foreach (SyncSummaryEntry e in syncSummary)
            {
                string item;
                if (e.slicedFiles)
                {
                    // A synced row holds the media name, the output name, then both full paths,
                    // e.g. "a.mp4,a.wav,C:\v\a.mp4,C:\o\a.wav".
                    item = System.IO.Path.GetFileName(e.mediaFilename) + "," +
                        System.IO.Path.GetFileName(e.outputFilename) + "," + e.mediaFilename + "," + e.outputFilename + "\n";
                    synced += item;
                }
                else
                {
                    // An unsynced row holds only the media file name and its full path, since no
                    // output exists.
                    item = System.IO.Path.GetFileName(e.mediaFilename) + "," +
                        e.mediaFilename + "\n";
                    unsynced += item;
                }

            }
            reportFile.Write(synced);
            reportFile.WriteLine("---Unsynced Files---");
            reportFile.Write(unsynced);
            reportFile.Close();
        }

        public void closeFile()
        {
        }
    }


    /// <summary>
    /// Pairs a media file with its extracted audio; equality and ordering use uid alone, ignoring
    /// every other field.
    /// </summary>
    public class filePair : IEquatable<filePair>, IComparable
    {
        public string mediaFileName;
        public string audioFileName;
        public long audioLength;
        public long sampleRate;
        public double audioLengthSec
        {
            get
            {
                if (sampleRate > 0)
                {
                    // Divides the stored length by the sample rate, e.g. 96000 at 48000 gives 2.0
                    // seconds; -1.0 flags a zero or negative rate instead of dividing.
                    return (double)audioLength / sampleRate;
                }
                else
                {
                    return -1.0;
                }
            }
        }
        public string uid;



        public bool Equals(filePair compareObject)
        {
            // Culture-sensitive string comparison of uids; this instance's uid must be non-null or
            // the call throws.
            if (uid.CompareTo(compareObject.uid) == 0) return true;

            return false;
        }

        public int CompareTo(object obj)
        {
            // The cast throws InvalidCastException for any other type; String.Compare orders a
            // null uid before non-null ones.
            filePair compareObject = (filePair)obj;
            return (String.Compare(this.uid, compareObject.uid));
        }

    }          //helper class for comparisions and easy retrieval.

    /// <summary>
    /// Audio placed on a shared timeline, where start and stop are absolute seconds bounding this
    /// element; identified by uid like filePair.
    /// </summary>
    public class MasterAudioElement : IEquatable<MasterAudioElement>, IComparable
    {
        public string mediaFileName;
        public string audioFileName;
        public long audioLength;
        public long sampleRate;
        public string uid;
        public double start;
        public double stop;



        /// <summary>
        /// Returns false with both outputs zeroed when the range misses the span, and a range that
        /// only touches start or stop counts as a miss; with start 10 and stop 20, a request of 5
        /// to 15 yields 0 and 5, and 12 to 25 yields 2 and 10.
        /// </summary>
        public bool clipStartEnd(double absoluteStart, double absoluteEnd, ref double relativeStart, ref double relativeEnd)
        {
            if ((absoluteEnd <= this.start) || (absoluteStart >= this.stop))
            {
                relativeEnd = 0.0;
                relativeStart = 0.0;
                return false;
            }
            else
            { //Start and End times need to be modified to be relative to their clip boundaries.
                if (absoluteEnd >= this.stop)
                {
                    relativeEnd = this.stop - this.start;
                }
                else
                {
                    relativeEnd = (absoluteEnd - this.start);
                }

                if (absoluteStart <= this.start)
                {
                    relativeStart = 0.0;
                }
                else
                {
                    relativeStart = (absoluteStart - this.start);
                }
                return true;
            }   //end else lock

        }   //end clipStartEnd

        /// <summary>
        /// Clips like clipStartEnd but also records how far the request begins before this element,
        /// so the slicer receives padding plus the full requested length.
        /// </summary>
        public bool subclip(double absoluteStart, double absoluteEnd, string outputFileName, int limitBits)
        {
            // Taken from the unclipped request, so with start 10 and stop 20 a request of 5 to 15
            // gives duration 10, padding 5, relativeStart 0 and relativeEnd 5.
            double duration = absoluteEnd - absoluteStart;


            double paddingStart = 0.0;
            double relativeStart, relativeEnd;

            // A non-overlapping request returns false before any slicing call, so no output file
            // is produced for it.
            if ((absoluteEnd <= this.start) || (absoluteStart >= this.stop))
            {
                relativeEnd = 0.0;
                relativeStart = 0.0;
                return false;
            }
            else
            { //Start and End times need to be modified to be relative to their clip boundaries.
                if (absoluteStart <= this.start)
                {
                    paddingStart = (this.start - absoluteStart);
                    relativeStart = (0.0);
                }
                else
                {
                    relativeStart = (absoluteStart - this.start);
                }

                if (absoluteEnd >= this.stop)
                {
                    relativeEnd = (this.stop - this.start);
                }
                else
                {
                    relativeEnd = (absoluteEnd - this.start);
                }

                AudioExtractWrapper.sliceAudioWithPadding(this.audioFileName, paddingStart, outputFileName, relativeStart, relativeEnd, duration, limitBits);

                // True means the slice call was made; the slicer's own outcome is not inspected
                // here.
                return true; //success
            }   //end else lock
        }   //end of subclip

        public bool Equals(MasterAudioElement compareObject)
        {
            if (uid.CompareTo(compareObject.uid) == 0) return true;

            return false;
        }

        public int CompareTo(object obj)
        {
            MasterAudioElement compareObject = (MasterAudioElement)obj;
            return (String.Compare(this.uid, compareObject.uid));
        }

    }   //end of master audio element

    public static class DualEyesHelpers
    {
        /// <summary>
        /// Treats a file as sound if libsndfile can open it for reading, and closes the handle so
        /// the probe holds nothing open.
        /// </summary>
        public static bool IsSoundFile(string fileName)
        {
            // Try opening the file with LibSndFile
            IntPtr sndFileHandle;

            try
            {
                SF_INFO sfinfo = new SF_INFO();
                // libsndfile expects the format field to be zero when opening a file for reading.
                sfinfo.format = 0;
                sndFileHandle = SFNativeMethods.wchar_open(fileName, SFNativeMethods.SFM_READ, ref sfinfo);
            }
            catch (System.Exception)
            {
                return false;
            }

            // A zero handle means libsndfile could not open or recognise the file.
            if (sndFileHandle == IntPtr.Zero)
            {
                return false;
            }
            else
            {
                SFNativeMethods.close(sndFileHandle);
                return true;
            }
        }

        public static bool isCompressedAudio(string extension)
        {
            // Expects the leading dot, so ".MP3" matches while "mp3" does not; a null extension
            // throws.
            if (extension.ToLower().CompareTo(".mp3") == 0) return true;
            if (extension.ToLower().CompareTo(".ac3") == 0) return true;
            if (extension.ToLower().CompareTo(".wma") == 0) return true;
            return false;
        }
    }
}
