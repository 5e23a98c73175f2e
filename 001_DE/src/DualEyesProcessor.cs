/*
 * Drives one synchronisation run as a BackgroundWorker DoWork handler. mainProcess first makes a
 * temporary .wav audio track for every FileTable row whose Process flag is set. If drift
 * correction is on, it asks the native Hydra2Main for each recording's clock-drift slope and
 * resamples those recordings. It then calls Hydra2Main again to place every clip on a shared
 * timeline and cuts each recording into pieces that match each camera clip, optionally swapping
 * them into the video. Recordings are kept in audioFileList and camera clips in mediaFileList,
 * each paired with a fresh GUID that comes back as an event's UUID. Each stage sets progressBase
 * and progressSize before its native or wrapper calls, and results are written back into the rows
 * and the report file.
 */
using System;
using System.IO;
using System.ComponentModel;
using System.Collections.Generic;
using System.Text;
using System.Diagnostics;
using System.Windows;
using System.Data;
using System.Runtime.InteropServices;
using System.Threading;
using System.Globalization;
using System.Management;
using DotNetWrappers;

namespace DE
{
    ///////////////////
    //
    // This class directly interacts with the Hydra library by:
    // Extracting the audio from the media files input
    // calling the native hydra library to find event boundaries and align the audio
    // Correcting for clock drift
    // Cutting up the original media files to match the orignal audio
    //
    //////////////////

    class DualEyesProcessor
    {
        /// <summary>
        /// The grid rows this run works on. FileName, FileType, Process and OutputName are read,
        /// and OutputName, FileType and Warning are overwritten with each stage's outcome.
        /// </summary>
        private FileTable projectFiles;
        /// <summary>
        /// Takes ReportProgress calls and is polled for CancellationPending between and inside
        /// stages; every use goes through the workerThread property.
        /// </summary>
        private BackgroundWorker processingThread;
        /// <summary>
        /// Camera clips (rows that are neither sound files nor compressed audio) with their
        /// extracted temp audio. They are sent to Hydra on trackIndex 0 and are the clips
        /// sliceAudioFile cuts audio for.
        /// </summary>
        private List<filePair> mediaFileList;
        /// <summary>
        /// Recordings (sound files and compressed audio) with their resampled temp audio. They are
        /// sent to Hydra on trackIndex 10001, drift-corrected in CorrectSlope and used as master
        /// audio when slicing; a pair removed here by a failed drift correction is skipped by the
        /// later stages.
        /// </summary>
        private List<filePair> audioFileList;
        /// <summary>
        /// Paths of temporary files made during the run: temp audio, drift-corrected copies and the
        /// numbered log. Entries are appended as each file is named or replaced.
        /// </summary>
        private List<String> deleteFileList;
        /// <summary>
        /// Holds hydraProgressCallBack as a ProgressDelegate. Passing this field to Hydra2Main
        /// keeps the same delegate object reachable for as long as the processor is, which covers
        /// the native call that invokes it.
        /// </summary>
        private readonly ProgressDelegate pCallBack;
        /// <summary>
        /// Parsed output of the latest CallHydra. The drift pass fills it first for CorrectSlope,
        /// then the matching pass overwrites it for sliceAudioFile.
        /// </summary>
        private HydraResults rawHydraResults;
        public event messageDelegate messageEvent;
        /// <summary>
        /// Log path handed to Hydra2Main as UTF-8 bytes; init_Logging replaces the constructor's
        /// value with the numbered file it actually opens.
        /// </summary>
        private string logPath;
        /// <summary>
        /// Only used when OutputDirectoryFlag is 2. It is the project-named folder inside the
        /// user's output folder, or the output folder itself if that subfolder can't be made;
        /// tempPath and MakeAudioFilename build on it.
        /// </summary>
        private String baseDirectory;
        /// <summary>
        /// Set when the rows come from more than one folder. tempPath and MakeAudioFilename then
        /// add the clip's parent folder name under baseDirectory, so clips from different folders
        /// get separate output folders.
        /// </summary>
        private bool multipleOutputDirectoriesInFileSet;
        /// <summary>
        /// Set when more than one row has FileType exactly "A".
        /// </summary>
        private bool multipleAudioFiles;

        /// <summary>
        /// Percent at which the current stage, file or event starts; the native and resample
        /// callbacks add their own fraction of progressSize to it.
        /// </summary>
        private double progressBase;
        /// <summary>
        /// Width of the current stage on the 0–100 bar; extractAudio narrows it to one row's share.
        /// </summary>
        private double progressSize;
        private double progressIncrement;

        /// <summary>
        /// Collects extraction and sync entries. mainProcess writes it out and builds the summary
        /// from it at the end, and a cancel during slicing closes it.
        /// </summary>
        private dualEyesReporter reportFile;

        // User Controlled Options
        private ProgramOptions userOptions;

        // unchanging between runs of the application.
        private const String relativeTempFolder = ("DualEyesTemp");
        /// <summary>
        /// Size in bytes of the native error buffer; the results buffer is 20 times this, 20480
        /// bytes.
        /// </summary>
        private const int bufferSize = 1024; // for hydra progress calls.
        /// <summary>
        /// Value given to every pair's sampleRate, and the rate ReplaceAudio asks for when
        /// converting to WAV.
        /// </summary>
        private const int targetSampleRate = 48000;
        /// <summary>
        /// Hydra timebase in frames per second: sequence lengths are sent in these frames and event
        /// starts are divided by it to get seconds.
        /// </summary>
        private const int FrameRate = 30;
        private const string blankString = "";
        /// <summary>
        /// Return code from extraction or resampling that makes extractAudio stop at once, which in
        /// turn makes mainProcess end the run.
        /// </summary>
        private const int OUT_OF_SPACE = -7;

        // public methods.

        public DualEyesProcessor(BackgroundWorker worker, FileTable project, ProgramOptions processingOptions, string logbase)
        {
            // Stores the worker, rows and options and settles where output goes from
            // OutputDirectoryFlag. The lists start empty and are only filled when mainProcess runs
            // extractAudio, so construction does no media work.
            multipleAudioFiles = false;
            multipleOutputDirectoriesInFileSet = false;
            userOptions = processingOptions;
            processingThread = worker;
            projectFiles = project;
            mediaFileList = new List<filePair>();
            audioFileList = new List<filePair>();
            deleteFileList = new List<String>();
            pCallBack = hydraProgressCallBack;
            filebase = logbase;
            progressBase = 0.0;
            progressSize = 1.0;
            progressIncrement = 0.0;
            logPath = filebase + Properties.Resources.LogExtension;

            //Decide on output behavior
           
            switch (userOptions.OutputDirectoryFlag)
            {
                // Flags other than 0, 1 and 2 leave baseDirectory null. tempPath and
                // MakeAudioFilename then take their per-input-folder branches, which never read
                // baseDirectory.
                default:
                    break;
                // Flags 0 and 1 write beside each input file, so no shared base folder is needed.
                case 0://Same folder as Input Files
                case 1:
                    baseDirectory = "";  // won't be used for each file will do a check later.
                    break;
                // Flag 2 writes into the user's folder. It makes that folder if missing, then a
                // subfolder named after the project, then scans the rows for mixed source folders
                // and counts recordings.
                case 2:
                    // first decide if it is there if not create.

                    String projectName = Path.GetFileName(userOptions.ProjectName);
                    String outputDir = userOptions.OutputDirectoryString;

                    //check the output directory
                    if (!Directory.Exists(outputDir))
                    {
                        try
                        {
                            Directory.CreateDirectory(outputDir);
                        }
                        catch (Exception e)
                        {
                            // Creating the output folder failed, so the options fall back to flag
                            // 0 and the break leaves the whole switch. baseDirectory stays null
                            // and the scans below are skipped; tempPath and MakeAudioFilename read
                            // this same field and follow the fallback too.
                            userOptions.OutputDirectoryFlag = 0;
                            Logging.LogString("Error: " + e.Message);
                            Logging.LogString("User Output Directory: " + outputDir + "\n");
                            Logging.LogString("Output Directory does not exist, forcing user to use default directory behavior\n");
                            break;
                        }
                    }

                    // Example: output folder D:\out and project path C:\proj\shoot give
                    // D:\out\shoot; GetFileName keeps any extension the project name has.
                    baseDirectory = userOptions.OutputDirectoryString  + Path.DirectorySeparatorChar + projectName;
                   
                    //check the project directory
                    if (!Directory.Exists(baseDirectory))
                    {
                        try
                        {
                            Directory.CreateDirectory(baseDirectory);
                           
                        }
                        catch (Exception )
                        {
                            // If the project subfolder can't be made, outputs go straight into the
                            // user's output folder.
                            Logging.LogString("Could not create " + baseDirectory + " using " + userOptions.OutputDirectoryString + "\n");
                            baseDirectory = userOptions.OutputDirectoryString;
                        }
                    }

               
                    // Comparing only neighbouring rows is enough: if any two rows have different
                    // folders, some adjacent pair must differ somewhere between them. With zero or
                    // one row the loop doesn't run and the flag stays false.
                    for(int row=0; row<projectFiles.Rows.Count-1;row++)
                    {
                        String first = Path.GetDirectoryName((String)(projectFiles.Rows[row]["FileName"]));
                        String second = Path.GetDirectoryName((String)(projectFiles.Rows[row + 1]["FileName"]));
                        if (first.CompareTo(second) != 0)
                        {
                            multipleOutputDirectoriesInFileSet = true;
                        }
                    }

                    // Check how many audio files are present
                    int audioFilesFound = 0;
                    // Counts rows whose FileType is exactly "A"; two or more set
                    // multipleAudioFiles.
                    for (int row = 0; row < projectFiles.Rows.Count; row++)
                    {
                        string fileType = (string)(projectFiles.Rows[row]["FileType"]);

                        if (fileType.CompareTo("A") == 0)
                        {
                            audioFilesFound++;
                        }
                    }
                    if (audioFilesFound > 1)
                    {
                        multipleAudioFiles = true;
                    }
                    else
                    {
                        multipleAudioFiles = false;
                    }

                    break;
            }
        }

        /// <summary>
        /// Base path for the log and report files. The constructor sets it from logbase;
        /// init_Logging adds the numbered log suffix and mainProcess adds the report extension.
        /// </summary>
        public string filebase
        {
            get;
            set;
        }

        //private
        private BackgroundWorker workerThread
        {
            get { return processingThread; }
            set { processingThread = value; }
        }

        /// <summary>
        /// Sends status text to the subscribers; with none, the message is dropped.
        /// </summary>
        private void raiseMessageEvent(String message)
        {
            if (messageEvent != null)
                messageEvent(this, message);
        }
        // private methods
        private int bool2int(bool value)
        {
            // Hydra's globals take ints, so each option flag is passed as 1 or 0.
            if (value)
            {
                return 1;
            }
            else
            {
                return 0;
            }
        }

        /// <summary>
        /// Opens a fresh native log, records the environment and hardware, and switches the
        /// thread's culture to invariant. mainProcess calls it first because CallHydra hands
        /// logPath to Hydra2Main, and because the culture change governs the name sort in
        /// ConstructHydraString.
        /// </summary>
        private void init_Logging()
        {
            // Probes numbered names from 0001 upward and takes the first that doesn't exist. With
            // base_0001 and base_0002 present, base_0003 is used, so an earlier run's log is not
            // reused.
            int i = 0;
            string logFileName;
            do
            {
                i = i + 1;
                logFileName = filebase + "_" + i.ToString("0000") + Properties.Resources.LogExtension;
            }
            while (File.Exists(logFileName));

            // The native log opens at the chosen name, and logPath is updated so Hydra2Main gets
            // the same file.
            HydraNativeMethods.InitLogging(logFileName);
            logPath = logFileName;
            // The log is queued with the other temporary files.
            deleteFileList.Add(logFileName);


            Logging.LogString("Dual Eyes Build :" + Properties.Resources.Build);
            Logging.LogString("Culture :" + Thread.CurrentThread.CurrentUICulture.ToString());
            Logging.LogString("ApartmentState :" + Thread.CurrentThread.ApartmentState.ToString());
            Logging.LogString("Context ID :" + Thread.CurrentContext.ContextID.ToString());
            Logging.LogString("Thread :" + Thread.CurrentThread.ExecutionContext.ToString());



            // find out what the os is and processers etc.             
            Logging.LogString("Main Module Filename: " + Process.GetCurrentProcess().MainModule.FileName);
            Logging.LogString("Main Module Name: " + Process.GetCurrentProcess().MainModule.ModuleName);
            Logging.LogString("Current Directory:" + Directory.GetCurrentDirectory());
            Logging.LogString("Command Line:" + Environment.CommandLine);
            Logging.LogString("Platform :" + Environment.OSVersion.Platform.ToString());
            Logging.LogString("ServicePack :" + Environment.OSVersion.ServicePack.ToString());
            Logging.LogString("Version :" + Environment.OSVersion.Version.ToString());
            Logging.LogString("Version :" + Environment.OSVersion.VersionString);
            Logging.LogString("Processor count : " + Environment.ProcessorCount.ToString());
            Logging.LogString("CLR version : " + Environment.Version.ToString());

            //Get processor serial number
            string cpuInfo = String.Empty;
            // Queries WMI for every processor instance and logs each non-empty processorID, one
            // line per instance.
            ManagementClass mc = new ManagementClass("win32_processor");
            ManagementObjectCollection moc = mc.GetInstances();

            foreach (ManagementObject mo in moc)
            {
                cpuInfo = mo.Properties["processorID"].Value.ToString();

                if (cpuInfo != "")
                {
                    Logging.LogString("CPUINFO: " + cpuInfo);
                }
            }


            //// Get machine information
            string manufacturer;
            string model;
            string systemType;
            // Logs the manufacturer, model and system type of each computer-system instance,
            // skipping empty values.
            ManagementClass mc2 = new ManagementClass("Win32_ComputerSystem");
            ManagementObjectCollection moc2 = mc2.GetInstances();

            foreach (ManagementObject mo in moc2)
            {
                manufacturer = mo.Properties["Manufacturer"].Value.ToString();

                if (manufacturer != "")
                {
                    Logging.LogString("manufacturer: " + manufacturer);
                }
                model = mo.Properties["Model"].Value.ToString();

                if (model != "")
                {
                    Logging.LogString("Model: " + model);
                }

                systemType = mo.Properties["SystemType"].Value.ToString();

                if (systemType != "")
                {
                    Logging.LogString("SystemType: " + systemType);
                }
            }


            //Set local culture to invariant - to try to aviod unicode issues with hydra not finding files.

            Thread.CurrentThread.CurrentCulture = CultureInfo.InvariantCulture;
            Logging.LogString("Culture after setting culture to invariant:" + Thread.CurrentThread.CurrentUICulture.ToString());                                  

        }

        /// <summary>
        /// Progress callback for the AudioExtractWrapper calls; it maps percentDone on 0–100 into
        /// the current slice. Example: progressBase 10, progressSize 5 and percentDone 50 give
        /// 12.5, truncated to 12. Always returns 0.
        /// </summary>
        private int audioProgress(float percentDone)
        {
            int percent = (int)((progressBase + (((percentDone / 100.0) * progressSize)) ));
            workerThread.ReportProgress(percent); return 0;
        }

        /// <summary>
        /// Gives each stage an equal slice of the bar and advances the stage counter passed by
        /// reference. With drift correction there are five stages (extract, analyse drift, correct
        /// drift, match, cut) of 20 points each, starting at 0, 20, 40, 60 and 80. Without it there
        /// are three stages of 33, starting at 0, 33 and 66, so the bar tops out at 99.
        /// </summary>
        private void setProgressParameters(ref int processingStep)
        {
            double steps;


            if (userOptions.CorrectDrift)
            {
                steps = 20.0;
            }
            else
            {
                steps = 33.0;
            }


            // processingStep is 1-based, so stage 1 starts at 0.
            progressSize = steps;
            progressBase = (processingStep - 1) * steps;
            processingStep++;
        }

        /// <summary>
        /// Runs on the worker thread, and the stages must run in this order because each uses what
        /// the previous one left. extractAudio fills the lists, CallHydra reads them through
        /// ConstructHydraString, CorrectSlope repoints recordings to corrected files before the
        /// matching call, and sliceAudioFile reads that call's rawHydraResults. After each stage a
        /// pending cancel ends the run with the Cancelled message.
        /// </summary>
        public void mainProcess(object sender, DoWorkEventArgs e)
        {
            // Stage counter from 1; setProgressParameters turns it into each stage's base and
            // increments it.
            int globalProcessingStep = 1;
 
            init_Logging();
            Logging.LogString("Beginning Main Process");
           
            // The report is created before extraction because extractAudio adds an entry for each
            // processed file.
            reportFile = new dualEyesReporter(filebase + Properties.Resources.ReportExtension);

            //----------Extract audio;--------------

            setProgressParameters(ref globalProcessingStep);
            raiseMessageEvent(Properties.Resources.ExtractionString);
            // ReportProgress takes an int percent, so the stage's base is truncated.
            workerThread.ReportProgress((int)progressBase);

            Logging.LogOptions(userOptions);
            Logging.LogString("Extracting Audio");

            // extractAudio returns -1 only for an empty table, OUT_OF_SPACE when a temp file
            // couldn't be written, -4 on cancel and 0 otherwise. A -4 is caught by the cancel
            // check that follows.
            int returnValue = extractAudio();

            if (returnValue == -1)
            {
                Logging.LogString("No Audio to extract");
                raiseMessageEvent(Properties.Resources.NoClips);
                cleanup();
                return;
            }
            else if (returnValue == OUT_OF_SPACE)
            {
                Logging.LogString("Out Of Space");
                raiseMessageEvent("Out Of space");
                cleanup();
                return;
            }

            if (workerThread.CancellationPending == true) // user cancel check
            {
                Logging.LogString("Cancel pressed");
                raiseMessageEvent(Properties.Resources.Cancelled);
                cleanup();
                return;
            }


            // ----------Check for clock drift (if requested) -----------------
            if (userOptions.CorrectDrift)
            {
                Logging.LogString("Running correct drift pass");
                setProgressParameters(ref globalProcessingStep);
                raiseMessageEvent(Properties.Resources.AnalyzeClockDrift);
                workerThread.ReportProgress((int)progressBase);

                // do the hydra call to find the slope
                rawHydraResults = CallHydra();

                // hydra should not really return null. but if it does it is because the user pressed cancel.
                if (rawHydraResults == null)
                {
                    // A null result with no pending cancel ends the run with the unknown-error
                    // message. With a cancel pending, the check below reports Cancelled instead.
                    Logging.LogString("No hyrda output");
                    if (workerThread.CancellationPending == false)
                    {
                        Logging.LogString("Cancelling after correct drift pass");
                        raiseMessageEvent(Properties.Resources.UnknownError);
                        cleanup();
                        return;
                    }
                }

                // Look for cancel
                if (workerThread.CancellationPending == true) // user cancel check
                {
                    Logging.LogString("Cancelling after correct drift pass");
                    raiseMessageEvent(Properties.Resources.Cancelled);
                    cleanup();
                    return;
                }
                // resample the audio according to the results, 


                setProgressParameters(ref globalProcessingStep);
                // CorrectSlope reads the drift pass's rawHydraResults; the matching call further
                // down replaces them with results built from the corrected files.
                Logging.LogString("Correcting audio files based on slope");
                raiseMessageEvent(Properties.Resources.CorrectingDrift);
                CorrectSlope();
            }


            if (workerThread.CancellationPending == true) // user cancel check
            {
                Logging.LogString("Canceled pressed");
                raiseMessageEvent(Properties.Resources.Cancelled);
                cleanup();
                return;
            }

            //-------------Call Hydra--------------------

            setProgressParameters(ref globalProcessingStep);
            raiseMessageEvent(Properties.Resources.MatchingAudio);
            workerThread.ReportProgress((int)progressBase);
            Logging.LogString("Calling Hydra");
            // After any drift correction, ConstructHydraString now lists the corrected temp files,
            // so this call's event starts are the ones slicing uses.
            rawHydraResults = CallHydra();



            // if user cancels again this is what happens.
            if (workerThread.CancellationPending == true) // user cancel check
            {
                Logging.LogString("cancel pressed");
                raiseMessageEvent(Properties.Resources.Cancelled);
                cleanup();
                return;
            }


            // hydra should not really return null. but if it does it is because the user pressed cancel.
            if (rawHydraResults == null)
            {
                // A null result here means Hydra2Main threw, returned 3, gave text that couldn't
                // be parsed or gave no event groups. The run ends with SyncingError.
                Logging.LogString("No hydra results");
                raiseMessageEvent(Properties.Resources.SyncingError);
                return;
            }


            //---------------Cut audio segments---------------
            Logging.LogString("Cutting audio segments");
            // This has to come before sliceAudioFile, which spreads progressSize over the events
            // starting at progressBase.
            setProgressParameters(ref globalProcessingStep);
            raiseMessageEvent(Properties.Resources.CuttingAudio);
            workerThread.ReportProgress((int)progressBase);
            sliceAudioFile();

            if (workerThread.CancellationPending == true)
            {
                raiseMessageEvent(Properties.Resources.Cancelled);
                cleanup();
                return;
            }

            //---------------Clean up-------------------
            cleanup();

            // check the results and write to log, and flag files that were not processed.
            foreach (DataRow row in this.projectFiles.Rows)
            {
                // Any selected row still without an OutputName gets "W" appended to its FileType
                // and a failed sync entry in the report. That covers a camera clip whose
                // OutputName was cleared at slicing and that overlapped no recording. Rows whose
                // extraction failed already carry an error OutputName and are not touched.
                string outputString = (string)row["OutputName"];
                bool processRow = (bool)row["Process"];
                if ((processRow) && (outputString.Length == 0))
                {
                    // did not produce an output;
                    row["FileType"] = (string)(row["FileType"]) + "W";
                    row["OutputName"] = Properties.Resources.CouldNotSyncString;
                    reportFile.addSyncEntry((string)row["FileName"], "", false);
                }
            }

            // The report file and summary are produced only on this normal path; the early returns
            // above skip them.
            reportFile.writeReportToFile();

            string summary = reportFile.generateSummaryString();
            raiseMessageEvent(summary);
            Logging.LogString("Finished!!");
            // Closes the native log opened in init_Logging.
            HydraNativeMethods.CloseLogging();
        }

        /// <summary>
        /// The temp audio name keeps the full source name, extension included. clip.mov becomes
        /// clip.mov_synctemp.wav in the folder tempPath picks, so clip.mov and clip.avi don't
        /// collide.
        /// </summary>
        private string generateFilename(String inputFilename)
        {
            String output;
            output = tempPath(inputFilename) + Path.DirectorySeparatorChar + Path.GetFileName(inputFilename) + "_synctemp.wav";
            return output;
        }

        /// <summary>
        /// Progress callback handed to Hydra2Main through pCallBack; it adds progressSize times p
        /// to the stage base. Example: base 60, size 20 and p 0.5 give 70. q is not read and the
        /// return is always 0.
        /// </summary>
        public int hydraProgressCallBack(float p, IntPtr q)
        {
            // Each term is truncated separately: base 33.0, size 33 and p 0.25 give 33 + 8 = 41.
            int percent = (int)(progressBase) + (int)(progressSize * p);

            //////////////////////////
            // update the progress, so it can be displayed to the user in the gui;
            workerThread.ReportProgress(percent);
            return 0;
        }

        private void cleanup()
        {
        }

        /// <summary>
        /// Walks every event of the drift pass and resamples each event's recording by the event's
        /// slope. A successful resample repoints the pair at the corrected copy and its new temp
        /// file. A failed one removes the pair from audioFileList, so matching and slicing skip it,
        /// and labels its row. Events of camera clips find no pair and are left alone.
        /// </summary>
        private void CorrectSlope()
        {
            byte[] errBuffer = new byte[bufferSize];
            // reparse  all the audiofiles, if slope is not below threshhold do an audio resample;
            foreach (HydraEventGroup group in rawHydraResults.eventGroupResults)
            {
                // iterate thru the event groups - they are created out of the number of media files present in fcp sequence.
                foreach (HydraEvent hydraEvent in group.eventResults)
                {
                    // there's an event here (hydra has been asked for overlap)

                    if (workerThread.CancellationPending == true) // user cancel check
                    {                        
                        return;
                    }

                    // Only recordings are in audioFileList, so camera-clip events give null here.
                    filePair pair = findAudioFilePair(hydraEvent.UUID);
                    if (pair != null)
                    {
                        // Both names are built before resampling; tempPath also creates the temp
                        // folder if needed.
                        String driftCorrectedFileName = generateDriftFileName(pair.mediaFileName);
                        String driftAudioFilename = generateDriftAudioFileName(pair.mediaFileName);
                        int driftResult = -100;

                        // Slopes within ±0.00001 count as no drift. A slope of 0.000005 skips
                        // resampling, while 0.00002 goes to resampleKeepingChannels.
                        double epsilon = 0.00001;
                        if (Math.Abs(hydraEvent.slope) < epsilon)
                        {
                            driftResult = 1; // code for don't need drift correct.
                        }
                        else
                        {
                            // Resamples the original recording (pair.mediaFileName), not its temp
                            // audio, into the _driftcorrected copy. The result code picks the
                            // branch below: 0 success, 1 no correction, 2 drift too great, 3 or
                            // negative error.
                            driftResult = AudioExtractWrapper.resampleKeepingChannels(pair.mediaFileName, driftCorrectedFileName, audioProgress, hydraEvent.slope);
                        }

                        if (driftResult == 0)
                        {
                            //copy over the local variables for the pair!
                            DataRow tempRow;
                            // Looked up before the pair is repointed. findAudioDataRow matches
                            // rows by pair.mediaFileName, which after the lines below names the
                            // corrected copy and no longer matches the grid.
                            tempRow = findAudioDataRow(pair.uid, this.audioFileList);
                            if (tempRow != null)
                            {
                                tempRow["OutputName"] = Properties.Resources.DriftCorrectedAudioString;
                            }
                            // The old temp audio is queued for deletion. The pair now points at
                            // the corrected recording and its freshly resampled temp file, which
                            // ConstructHydraString sends on the second Hydra call.
                            deleteFileList.Add(pair.audioFileName);
                            pair.mediaFileName = driftCorrectedFileName;
                            pair.audioFileName = driftAudioFilename;
                            AudioExtractWrapper.resampleAudio(driftCorrectedFileName, driftAudioFilename, audioProgress);
                            deleteFileList.Add(driftCorrectedFileName);

                        }
                        else if (driftResult == 1)
                        {
                            // No drift correction performed because it isn't needed.
                            ;
                        }
                        else if (driftResult == 2)
                        {
                            // A drift too great drops the recording: its temp audio is queued for
                            // deletion and it is neither matched nor sliced.
                            deleteFileList.Add(pair.audioFileName);
                            // The row lookup must come before Remove, since findAudioDataRow
                            // searches the list it is given and would no longer find this uid.
                            DataRow tempRow = findAudioDataRow(pair.uid, this.audioFileList);
                            this.audioFileList.Remove(pair);
                            if (tempRow != null)
                            {
                                tempRow["OutputName"] = Properties.Resources.DriftTooGreatErrorString;
                                tempRow["Warning"] = "W";
                            }

                        }
                        else if (driftResult == 3 || driftResult < 0)
                        {
                            // something went wrong during resample
                            deleteFileList.Add(pair.audioFileName);
                            // Again looked up before Remove; once out of audioFileList, this
                            // recording is ignored by matching and slicing.
                            DataRow tempRow = findAudioDataRow(pair.uid, this.audioFileList);
                            this.audioFileList.Remove(pair);

                            String message;
                            // A positive code (3) takes its text from errBuffer decoded as UTF-8,
                            // with NUL padding trimmed where it is used; negative codes get a
                            // fixed text.
                            if (driftResult > 0)
                            {

                                message = System.Text.Encoding.UTF8.GetString(errBuffer);
                            }
                            else
                            {
                                message="Resample Error\n";
                            }
                            if (tempRow != null)
                            {
                                tempRow["OutputName"] = "Audio Error:" + message.Trim('\0');
                                tempRow["Warning"] = "W";
                            }

                        }


                    }
                }
            }
        }

        /// <summary>
        /// Returns the folder for one input's temp audio, creating it if missing. With flag 2 and
        /// mixed source folders, C:\shoot\day1\clip.mov maps to baseDirectory\day1\DualEyesTemp;
        /// with flag 0 or 1 it maps to C:\shoot\day1\DualEyesTemp. If creation fails, the input's
        /// own folder is returned and temp files land beside the source.
        /// </summary>
        private string tempPath(string inputname)
        {
            // makes the directory, if not already there, and returns the path.
            string directory;

            switch (userOptions.OutputDirectoryFlag)
            {
                // Flag 0 and any unknown flag use this branch, which is the same as flag 1.
                default:
                    directory = Path.GetDirectoryName(inputname) + Path.DirectorySeparatorChar + relativeTempFolder;
                    break;
                case 1:
                    directory = Path.GetDirectoryName(inputname) + Path.DirectorySeparatorChar + relativeTempFolder;
                    break;
                case 2:
                    // also check for more than one project directory
                    if (multipleOutputDirectoriesInFileSet)
                    {
                        // Only the last folder name is kept, so inputs from C:\a\day1 and
                        // D:\b\day1 share one temp folder.
                        string userDir = Path.GetFileName(Path.GetDirectoryName(inputname));
                        directory = baseDirectory + Path.DirectorySeparatorChar + userDir + Path.DirectorySeparatorChar + relativeTempFolder;

                    }
                    else
                    {
                        directory = baseDirectory + Path.DirectorySeparatorChar + relativeTempFolder;
                    }

                    break;
            }

            Logging.LogString("Creating/Checking temp Directory : " + directory);
            // Checked on every call, and the name builders call this repeatedly, so the log gets a
            // line each time.
            if (!Directory.Exists(directory))
            {
                try
                {
                    Directory.CreateDirectory(directory);
                    Logging.LogString("Created Directory");
                }
                catch (Exception e)
                {
                    directory = Path.GetDirectoryName(inputname);
                    Logging.LogString(e.Message);
                }
            }
            else
            {
                Logging.LogString("Directory Exists");
            }


            return directory;
        }

        /// <summary>
        /// Example: C:\rec\take1.wav gives …\DualEyesTemp\take1_driftcorrected.wav; the source
        /// extension is kept.
        /// </summary>
        private string generateDriftFileName(String inputFilename)
        {
            String output;
            output = tempPath(inputFilename) + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(inputFilename) + "_driftcorrected" + Path.GetExtension(inputFilename);
            return output;
        }

        /// <summary>
        /// Example: take1.wav gives take1.wav_driftcorrected_synctemp.wav, the temp audio resampled
        /// from the corrected copy.
        /// </summary>
        private string generateDriftAudioFileName(String inputFilename)
        {
            String output;
            output = tempPath(inputFilename) + Path.DirectorySeparatorChar + Path.GetFileName(inputFilename) + "_driftcorrected_synctemp.wav";
            return output;
        }

        /// <summary>
        /// Encodes the current lists as Hydra input, sets the native globals from the options, runs
        /// Hydra2Main and parses its text output into HydraResults. Returns null when the call
        /// throws, returns 3, gives text that can't be parsed or has no event groups. Any other
        /// non-zero code is only logged, and parsing goes on.
        /// </summary>
        private HydraResults CallHydra()
        {
            Logging.LogString("Calling hydra \n");

            // Fixed sizes of 1024 and 20480 bytes, filled by the native call.
            byte[] errBuffer = new byte[bufferSize];
            byte[] resultsBuffer = new byte[bufferSize * 20];

            string hydraInput = ConstructHydraString();
            byte[] hydraInBuffer;
            byte[] hydraLogPathBuffer;

            // convert to bytes
            hydraInBuffer = System.Text.Encoding.UTF8.GetBytes(hydraInput);
            // The log path goes over as UTF-8 bytes, like the input text.
            hydraLogPathBuffer = System.Text.Encoding.UTF8.GetBytes(logPath);
            int resultInt;

            // set hydra globals
            HydraNativeMethods.SetHydraGlobals(bool2int(userOptions.ChronoOrder), bool2int(userOptions.LevelAudio), 0, bool2int(userOptions.TryHard), 0, bool2int(userOptions.EnableMultiProcessors), bool2int(userOptions.EnableMultiProcessors));

            // this looks to see if the dual eyes binary is a demo version and how long it will be good for.
            HydraNativeMethods.DaysLeft(errBuffer);
            //////////////////
            // Call hydra 2;
            try
            {
                Logging.LogString("Running Hydra \n");

                // Progress reports during this call arrive through pCallBack, which maps them into
                // the current stage.
                resultInt = HydraNativeMethods.Hydra2Main(hydraInBuffer, resultsBuffer, hydraLogPathBuffer, pCallBack, IntPtr.Zero, errBuffer);
                Logging.LogString("Hyrdra return value " + resultInt.ToString());
            }
            catch (Exception hydraError)
            {
                Logging.LogString("Hydra thrown and error \n");
                MessageBox.Show(hydraError.Message);
                return null;
            }

            // Trailing NUL padding is trimmed before logging.
            string errorString = System.Text.Encoding.UTF8.GetString(errBuffer).Trim('\0');
            Logging.LogString("Hydra Error :" + errorString + "\n");

            if (resultInt == 3)
            {
                return null; // this is basically the user cancel case.
            }
            if (resultInt != 0)
            {
                Logging.LogString("Hydra return is non-zero " + resultInt.ToString());
            }


            // The whole results buffer is decoded without trimming, then logged both as one block
            // and line by line.
            string result = System.Text.Encoding.UTF8.GetString(resultsBuffer);
            Logging.LogString("---Result string converted from UTF 8---\n");
            Logging.LogString(result);

            foreach (string resultLine in result.Split('\n'))
            {
                Logging.LogString(resultLine + "\n");
            }



            // convert to object
            HydraResults hydraOut;
            try
            {
                // Any exception from HydraResults counts as a parse failure: the user sees a
                // message box and the method returns null.
                hydraOut = new HydraResults(result);
            }
            catch (Exception hydraParseError)
            {
                Logging.LogString("Hydra parse error." + hydraParseError.Message);
                MessageBox.Show(Properties.Resources.FatalParseErrorString + "\n" + hydraParseError.Message);
                return null;
            }
            // Zero event groups is shown to the user and treated as a failure.
            if (hydraOut.numEventGroups == 0)
            {
                Logging.LogString("No event groups \n");
                MessageBox.Show(Properties.Resources.UnknownHydraError);
                return null;
            }
            return hydraOut;
        }

        /// <summary>
        /// Builds the Hydra project text: fixed options, then one sequence per recording on track
        /// 10001 and one per camera clip on track 0. Each list is sorted by file name and laid end
        /// to end on its own timeline, so the file name, not grid order, sets the layout.
        /// </summary>
        private String ConstructHydraString()
        {

            Logging.LogString("Constructing hydra inputs");

            // These options are the same on every call; only the sequences change.
            HydraProject thisProject = new HydraProject();

            // any hydra options that are preset.
            thisProject._Environment = "FCP_SEQUENCE";
            thisProject.algorithm = "smel";
            thisProject.eventNTSC = false;//drop frame,
            thisProject.eventRateTimebase = FrameRate;

            // tempDirectory is the system temp folder, not DualEyesTemp.
            thisProject.tempDirectory = Path.GetTempPath();

            // setup the sequences;

            long tempStart = 0;
            int tempOrdinal = 0;
            // set the fake video tracks first 

            // sort by name (ProTools-like)

            audioFileList.Sort(CompareFilePairMediaName);

            // The sort is done in place and by file name only. String.Compare follows the current
            // culture, which init_Logging set to invariant, so the order doesn't vary with the
            // machine's locale.
            for (int count = 0; count < audioFileList.Count; count++)
            {
                filePair pair = audioFileList[count];
                FcpHydraSequence sequence = new FcpHydraSequence();

                sequence.eventNTSC = false;
                sequence.eventRateTimebase = FrameRate;

                // Length in 30 fps frames, rounded. 480000 sample frames at 48000 Hz is 10 s, so
                // 300 frames; with tempStart 0 the sequence runs 0–300 and the next starts at 301.
                long length = (long)(Math.Round((((double)pair.audioLength / pair.sampleRate) * sequence.eventRateTimebase)));
                sequence.start = tempStart;
                sequence.end = tempStart + length;
                sequence._in = 0;
                sequence._out = length;
                sequence.AudioFileName = pair.audioFileName;
                sequence.MediaFileName = pair.mediaFileName;
                sequence.numMarkers = 0;
                sequence.subclipIn = 0;
                sequence.subclipOut = 0;
                // Recordings go on track 10001 and camera clips below on track 0; ordinals count
                // up from 0 within each list.
                sequence.trackIndex = 10001;
                sequence.ordinal = tempOrdinal;
                tempOrdinal++;


                tempStart = sequence.end + 1;
                // Results come back keyed by this uid: each HydraEvent's UUID is looked up against
                // these pairs.
                sequence.UID = pair.uid;
                thisProject.Add_Sequence(sequence);

            }


            // The camera timeline restarts at 0, separate from the recordings' layout.
            tempStart = 0;
            tempOrdinal = 0;
            // now we do the main video
            // sort it first
            mediaFileList.Sort(CompareFilePairMediaName);
            for (int count = 0; count < mediaFileList.Count; count++)
            {
                filePair pair = mediaFileList[count];

                FcpHydraSequence sequence = new FcpHydraSequence();
                sequence.eventNTSC = false;
                sequence.eventRateTimebase = FrameRate;

                // Same length formula as for the recordings.
                long length = (long)(Math.Round((((double)pair.audioLength / pair.sampleRate) * sequence.eventRateTimebase)));

                sequence.AudioFileName = pair.audioFileName;
                sequence.MediaFileName = pair.mediaFileName;
                sequence.numMarkers = 0;
                sequence.subclipIn = 0;
                sequence.subclipOut = 0;
                sequence.trackIndex = 0;
                sequence.ordinal = tempOrdinal;
                tempOrdinal++;
                sequence.start = tempStart;
                sequence.end = tempStart + length;
                sequence._in = 0;
                sequence._out = length;
                tempStart = sequence.end + 1;

                sequence.UID = pair.uid;

                thisProject.Add_Sequence(sequence);
            }

            // CallHydra encodes this text as UTF-8 for Hydra2Main.
            return thisProject.ToString();
        }

        /// <summary>
        /// Opens the file through SFNativeMethods only to read its header into SF_INFO, and returns
        /// the frame count. ConstructHydraString divides it by sampleRate to get seconds.
        /// </summary>
        public long FindAudioLength(string filename)
        {
            SF_INFO fileInfo = new SF_INFO();

            IntPtr output = SFNativeMethods.wchar_open(filename, Constants.SFM_READ, ref fileInfo);
            SFNativeMethods.close(output);
            return fileInfo.frames;
        }

        /// <summary>
        /// Compares file names only and ignores folders. C:\a\clip.mov and D:\b\clip.mov compare
        /// equal, so their relative order after Sort is not fixed.
        /// </summary>
        static int CompareFilePairMediaName(filePair x, filePair y)
        {
            String xName, yName;

            xName = Path.GetFileName(x.mediaFileName);
            yName = Path.GetFileName(y.mediaFileName);
            return String.Compare(xName, yName);
        }

        /// <summary>
        /// Linear search of audioFileList by uid, returning the first match or null; camera-clip
        /// ids are never in this list.
        /// </summary>
        private filePair findAudioFilePair(String uid)
        {
            foreach (filePair pair in audioFileList)
            {
                if (pair.uid.CompareTo(uid) == 0)
                {
                    return pair;
                }
            }
           
            return null;
        }

        /// <summary>
        /// Maps a uid to its grid row in two steps: the first pair in fileSet with that uid, then
        /// the first row whose FileName equals that pair's mediaFileName. Returns null if either
        /// step fails. That happens for compressed-audio pairs, whose mediaFileName is the
        /// intermediate .wav rather than the row's file.
        /// </summary>
        private DataRow findAudioDataRow(String uid, List<filePair> fileSet)
        {
            foreach (filePair pair in fileSet)
            {
                if (String.Compare(pair.uid, uid) == 0)
                {
                    // cross reference into the main rows
                    foreach (DataRow row in this.projectFiles.Rows)
                    {
                        // String.Compare is case-sensitive, so the paths must match in case too.
                        if (String.Compare((string)row["FileName"], pair.mediaFileName) == 0)
                        {
                            return row;
                        }
                    }

                }
            }
            return null;


        }

        /// <summary>
        /// Same search as findAudioFilePair but over any list; sliceAudioFile uses it on
        /// mediaFileList.
        /// </summary>
        private filePair findFilePair(String uid, List<filePair> fileSet)
        {
            // return the file pair matching the UUID
            foreach (filePair pair in fileSet)
            {
                if (String.Compare(pair.uid, uid) == 0)
                {
                    return pair;
                }
            }
            return null;

        }

        /// <summary>
        /// First stage: makes temp audio for every row with Process set, splitting rows three ways.
        /// Sound files are resampled, compressed audio is decoded to an intermediate .wav and then
        /// resampled, and everything else is treated as video and has its audio extracted. Sound
        /// and compressed audio go to audioFileList, video to mediaFileList. Returns -1 for an
        /// empty table, -4 on cancel, OUT_OF_SPACE to abort and 0 otherwise; other failures only
        /// mark the row.
        /// </summary>
        private int extractAudio()
        {
            Logging.LogString("-----Extract Audio ----");

            int filesProcessed = 0;
            int numberOfProjectRows = this.projectFiles.Rows.Count;
            // Saved so each file's base is measured from the stage start, not from the previous
            // file.
            double localProgressBase = progressBase;
            int resampleResult;
            int extractionResult;

            if (this.projectFiles.Rows.Count == 0)
            {
                return -1;
            }

            // Shares the stage among all rows, selected or not. With 20 points and 4 rows each
            // gets 5, so if only 2 rows are selected the bar reaches at most 10 during extraction.
            this.progressSize = progressSize / numberOfProjectRows;
            foreach (DataRow row in this.projectFiles.Rows)
            {
                // Clears every row's results from an earlier run and cuts FileType back to its
                // first letter, which drops a "W" added before. This runs before the cancel check,
                // so a cancelled row is still reset.
                row["Warning"] = "";
                row["OutputName"] = "";
                row["FileType"] = ((string)row["FileType"]).Substring(0, 1);


                if (workerThread.CancellationPending == true) // user cancel check
                {
                    return -4;

                }

                if ((bool)row["Process"] == true)
                {
                    // get the filename from the cell;
                    string mediaFilename = (string)row["FileName"];
                    string extension = Path.GetExtension(mediaFilename);

                    //show user progress in window
                    raiseMessageEvent(Properties.Resources.ExtractionString + "\n" + Path.GetFileName(mediaFilename));
                    // Uses the count of selected rows handled so far, so the third selected row
                    // starts at base + 2 × size.
                    this.progressBase = localProgressBase + (progressSize * filesProcessed);
                    Logging.LogString("Reporting Progress\n");
                    workerThread.ReportProgress((int)progressBase);
                    filesProcessed = filesProcessed + 1;

                    // Report status in the log file
                    Logging.LogString("Input filename : " + mediaFilename);
                    Logging.LogString("Checking if the file is a sound file\n");

                    // The tests run in order, so a file IsSoundFile accepts never reaches the
                    // compressed-audio extension check.
                    if (DualEyesHelpers.IsSoundFile(mediaFilename))
                    {
                        Logging.LogAudioFileInfo(mediaFilename);
                        //everything can get mangled if we don't convert to 48k today;

                        filePair newPair = new filePair();

                        newPair.audioFileName = generateFilename(mediaFilename);
                        newPair.mediaFileName = mediaFilename;

                        // Queued for deletion before it exists, so a reused or failed temp file is
                        // listed as well.
                        deleteFileList.Add(newPair.audioFileName);

                        // GenerateTempFile returns false only when reuse is on and a file
                        // IsSoundFile accepts already sits at this path. In that case resampling
                        // is skipped and the existing file counts as success.
                        if (GenerateTempFile(newPair.audioFileName))
                        {
                            resampleResult = AudioExtractWrapper.resampleAudio(newPair.mediaFileName, newPair.audioFileName, audioProgress);
                            Logging.LogString("tempfile: " + newPair.audioFileName + " resample result =" + resampleResult);

                            if (resampleResult == 0)
                            {
                                // A zero result is not taken on its own: if the file is missing,
                                // the row is treated as failed with -1.
                                if (File.Exists(newPair.audioFileName) == false)
                                {
                                    Logging.LogString("Fatal Error, Expected temp output file does not exist");
                                    resampleResult = -1;
                                    MessageBox.Show("Could not create:" + newPair.audioFileName);
                                }
                                else
                                {
                                Logging.LogString("Temp directory created successfully\n");
                                
                                }
                                
                            }

                            // Running out of space ends the whole stage at once, and rows after
                            // this one keep their cleared state.
                            if (resampleResult == OUT_OF_SPACE)
                            {
                                return resampleResult;
                            }
                        }
                        else
                        {
                            Logging.LogString("File re-use flag selected and file temp file exists");
                            resampleResult = 0;
                        }

                        Logging.LogString("Resample results :" + resampleResult.ToString());

                        if (resampleResult == 0)
                        {
                            newPair.audioLength = FindAudioLength(newPair.audioFileName);
                            // A new GUID on every run, so Hydra's UUIDs only refer to this run's
                            // pairs.
                            newPair.uid = Guid.NewGuid().ToString();
                            // audioLength is in sample frames, so sampleRate must be the rate the
                            // temp file was written at. The resample above converts to
                            // targetSampleRate.
                            newPair.sampleRate = targetSampleRate;
                            audioFileList.Add(newPair);
                            row["OutputName"] = Properties.Resources.AudioFileString;

                            reportFile.addExtractionEntry(newPair.mediaFileName, newPair.audioFileName, true, false, true, false, false);

                        }
                        else
                        {
                            // A failed row gets an error OutputName and a "W" flag and joins
                            // neither list, so Hydra never sees it.
                            row["OutputName"] = Properties.Resources.ResampleErrorString;
                            row["FileType"] = (string)(row["FileType"]) + "W";

                            reportFile.addExtractionEntry(newPair.mediaFileName, newPair.audioFileName, false, false, true, false, false);
                        }
                    }
                    else if (DualEyesHelpers.isCompressedAudio(extension))
                    {
                        Logging.LogString("---Compressed Audio file----");
                        Logging.LogFileInfo(mediaFilename);

                        // Compressed format,
                        filePair newPair2 = new filePair();

                        // Two temp files are used. finalTempOutput is the decoded .wav with dots
                        // turned into underscores (song.mp3 → song_mp3.wav), and tempOutputFile is
                        // its resampled copy (song.mp3_synctemp.wav).
                        String tempOutputFile = generateFilename(mediaFilename);
                        String finalTempOutput = tempPath(mediaFilename) + Path.DirectorySeparatorChar + Path.GetFileName(mediaFilename).Replace(".", "_") + ".wav";
                        deleteFileList.Add(finalTempOutput);

                        // The reuse check looks only at the decoded .wav; when it is reused, the
                        // resample step is skipped too.
                        if (GenerateTempFile(finalTempOutput) == true)
                        {
                            //Attempt to extract audio from mp3
                            Logging.LogString("Extracting MP3 file\n");
                            Logging.LogString("Trying to use Quicktime");
                            extractionResult = AudioExtractWrapper.Qtax_AudioDump(mediaFilename, finalTempOutput);

                            // A negative result from Qtax_AudioDump falls back to
                            // Dsax_ExtractionStereo on the same output path.
                            if (extractionResult < 0)
                            {
                                Logging.LogString("Quicktime failed, trying Direct Show");
                                extractionResult = AudioExtractWrapper.Dsax_ExtractionStereo(mediaFilename, finalTempOutput, true, audioProgress);
                            }


                            // The resample runs only if one of the extractors succeeded, and its
                            // result then replaces extractionResult.
                            if (extractionResult >= 0)
                            {
                                // converts the sample rate (and bit rate).
                                extractionResult = AudioExtractWrapper.resampleAudio(finalTempOutput, tempOutputFile, audioProgress);
                            }
                        }
                        else
                        {
                            Logging.LogString("File reuse selected and file exists");
                            extractionResult = 0;
                        }

                        Logging.LogString("Resample Result " + extractionResult.ToString());
                        if (extractionResult >= 0)
                        {
                            newPair2.audioFileName = tempOutputFile;
                            // The pair's media file is the decoded .wav, not the compressed
                            // original. Slicing therefore cuts from the .wav, and findAudioDataRow
                            // can't map this pair back to its row.
                            newPair2.mediaFileName = finalTempOutput;
                            newPair2.audioLength = FindAudioLength(newPair2.audioFileName);
                            newPair2.uid = Guid.NewGuid().ToString();
                            newPair2.sampleRate = targetSampleRate;

                            row["OutputName"] = Properties.Resources.MP3AudioFileString;
                            audioFileList.Add(newPair2);
                            reportFile.addExtractionEntry(newPair2.mediaFileName, newPair2.audioFileName, true, true, false, false, false);
                        }
                        else
                        {
                            // Running out of space aborts as in the other branches; any other
                            // failure gets a failure label but no "W" flag.
                            if (extractionResult == OUT_OF_SPACE)
                            {
                                return extractionResult;
                            }
                            row["OutputName"] = Properties.Resources.MP3AudioFailString;
                            reportFile.addExtractionEntry(newPair2.mediaFileName, newPair2.audioFileName, false, true, false, false, false);
                            // fall thru
                        }
                    }
                    else
                    {
                        //Assume it is a media file
                        Logging.LogFileInfo(mediaFilename);

                        filePair newPair = new filePair();
                        newPair.mediaFileName = mediaFilename;

                        newPair.audioFileName = generateFilename(mediaFilename);
                        deleteFileList.Add(newPair.audioFileName);


                        // Same reuse rule as for sound files, applied to the extracted .wav.
                        if (GenerateTempFile(newPair.audioFileName) == true)
                        {
                            extractionResult = AudioExtractWrapper.Extract(newPair.mediaFileName, newPair.audioFileName, audioProgress);
                            // A missing output only overrides a non-negative result; a negative
                            // result keeps its own code for the checks below.
                            if (File.Exists(newPair.audioFileName) == false && extractionResult >= 0)
                            {
                                extractionResult = -1;
                                MessageBox.Show("Could not create :" + newPair.audioFileName);
                            }
                        }
                        else
                        {
                            Logging.LogString("File resuse selected and file exists");
                            extractionResult = 0;
                        }

                        Logging.LogString("Extraction result : " + extractionResult.ToString());
                        if (extractionResult >= 0)
                        {
                            // add to the list of files;
                            Logging.LogAudioFileInfo(newPair.audioFileName);
                            newPair.audioLength = FindAudioLength(newPair.audioFileName);
                            newPair.uid = Guid.NewGuid().ToString();
                            newPair.sampleRate = targetSampleRate;
                            // Camera clips only: their audio is matched against the recordings but
                            // never used as master audio.
                            mediaFileList.Add(newPair);

                            reportFile.addExtractionEntry(newPair.mediaFileName, newPair.audioFileName, true, false, false, false, true);
                        }
                        else
                        {
                            //Maybe it was an hh or divx file
                            if (extractionResult == -3)
                            {
                                // -3 gets its own message resource; every other failure except
                                // running out of space gets the generic one.
                                Logging.LogString("could not find quicktime");
                                row["OutputName"] = Properties.Resources.ExtractErrorStringQuickTime;
                            }
                            else if (extractionResult == OUT_OF_SPACE)
                            {
                                MessageBox.Show("Out of Space, Could not create " + newPair.audioFileName);
                                Logging.LogString("Out of Space, Could not create " + newPair.audioFileName);
                                return extractionResult;
                            }
                            else
                            {
                                row["OutputName"] = Properties.Resources.ExtractErrorString;
                            }
                            // The "W" flag marks the failed row; it is cleared again at the start
                            // of the next extraction.
                            row["FileType"] = (string)(row["FileType"]) + "W";
                            reportFile.addExtractionEntry(newPair.mediaFileName, newPair.audioFileName, false, false, false, false, true);

                        }
                    }

                }

            }
            return 0;
        }

        /// <summary>
        /// Decides whether a temp file must be made. It returns false, meaning reuse, only when
        /// UsingExistingTemp is on, the file exists and IsSoundFile accepts it. An existing file
        /// that fails the check is regenerated, and with reuse off every file is regenerated.
        /// </summary>
        private bool GenerateTempFile(string FileName)
        {
            if (userOptions.UsingExistingTemp == true)
            {
                if (File.Exists(FileName) == true)
                {
                    if (DualEyesHelpers.IsSoundFile(FileName) == true)
                    {
                        return false;
                    }
                    else
                    {
                        return true;
                    }
                }
                else
                {
                    return true;
                }
            }
            return true;
        }

        /// <summary>
        /// Names a cut of master audio for one camera clip. The long form is clip name, clip
        /// extension with its dot turned into an underscore, "_from_", master name and extension:
        /// C:\cam\clip.mov with master D:\rec\take1.wav and ".wav" gives
        /// C:\cam\clip_mov_from_take1.wav. Flags 0, 1 and unknown use this form beside the input;
        /// flag 2 writes under baseDirectory and may use the short form.
        /// </summary>
        private String MakeAudioFilename(String inputFilename, String audioFilename, String extension, bool longName)
        {
            String resultString = "";
            switch (userOptions.OutputDirectoryFlag)
            {
                case 0: // input
                    resultString = Path.GetDirectoryName(inputFilename) + Path.DirectorySeparatorChar +
                    Path.GetFileNameWithoutExtension(inputFilename) + Path.GetExtension(inputFilename).Replace('.', '_') + "_from_" + Path.GetFileNameWithoutExtension(audioFilename) + extension;
                    break;
                case 1: // temp
                    resultString = Path.GetDirectoryName(inputFilename) + Path.DirectorySeparatorChar +
                    Path.GetFileNameWithoutExtension(inputFilename) + Path.GetExtension(inputFilename).Replace('.', '_') + "_from_" + Path.GetFileNameWithoutExtension(audioFilename) + extension;
                    break;
                case 2: // user
                    // With mixed source folders, each source folder name gets its own subfolder,
                    // made here if needed; if that fails, output falls back to baseDirectory.
                    String outputDir = baseDirectory;
                    if (multipleOutputDirectoriesInFileSet == true)
                    {
                        String userDir = Path.GetFileName(Path.GetDirectoryName(inputFilename));
                        outputDir = baseDirectory + Path.DirectorySeparatorChar + userDir;

                        if ((Directory.Exists(outputDir) == false))
                        {
                            try
                            {
                                Directory.CreateDirectory(outputDir);
                            }
                            catch (Exception e)
                            {
                                Logging.LogString("Error creating output directory " + outputDir + "\n");
                                Logging.LogString("Error Message: " + e.Message + "\n");
                                outputDir = baseDirectory;

                            }
                        }
                    }

                    // The short form is the clip name with the master's extension: clip.mov with
                    // ".wav" gives outputDir\clip.wav.
                    if (longName == false)
                    {
                        resultString = outputDir + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(inputFilename) + extension;
                    }
                    // The long form is used when requested, or when the short name equals the
                    // input path exactly. Example: input D:\out\shoot\clip.wav with a .wav master
                    // would give the same path, so clip_wav_from_take1.wav is used instead and the
                    // cut isn't written over that input.
                    if ((longName == true) || (resultString.Trim().CompareTo(inputFilename) == 0))
                    {
                        resultString = outputDir + Path.DirectorySeparatorChar +
                        Path.GetFileNameWithoutExtension(inputFilename) + Path.GetExtension(inputFilename).Replace('.', '_') + "_from_" + Path.GetFileNameWithoutExtension(audioFilename) + extension;
                    }
                    break;
                default:
                    resultString = Path.GetDirectoryName(inputFilename) + Path.DirectorySeparatorChar +
                    Path.GetFileNameWithoutExtension(inputFilename) + Path.GetExtension(inputFilename).Replace('.', '_') + "_from_" + Path.GetFileNameWithoutExtension(audioFilename) + extension;
                    break;
            }

            return resultString;
        }

        /// <summary>
        /// Puts a cut of audio into a copy of the camera clip, choosing by the video's extension.
        /// The mov and avi extensions each have a wrapper call, and anything else returns false.
        /// The new video keeps the cut's folder and name with the video extension, so
        /// clip_mov_from_take1.wav becomes clip_mov_from_take1 plus the mov extension. The caller
        /// only uses outputfilename when this returns true.
        /// </summary>
        private bool ReplaceAudio(string videoSource, string audioSource, ref string outputfilename)
        {
            string extension = Path.GetExtension(videoSource);
            string replacementSource = audioSource;
            string replacementExtension = Path.GetExtension(audioSource);
            string wavExtension = Properties.Resources.WAVExtension;
            string movExtension = Properties.Resources.MOVExtension;
            string aviExtension = Properties.Resources.AVIExtension;
            int replaceResult;

            Logging.LogString("\nSource : " + audioSource + ", videosource:" + videoSource + ", AudioExt:" + replacementExtension + ", extension:" + extension);
            Logging.LogString("wav Extension: " + wavExtension);
            Logging.LogString("mov Extension: " + movExtension);
            Logging.LogString("avi Extension: " + aviExtension);



            // make sure audio source is a wav or aiff file;
            if (extension.ToLower().CompareTo(movExtension) == 0)
            {
                Logging.LogString("-----Mov file------");

                bool usingTemp = false;

                // For mov, WAV and AIFF audio go in as they are. Any other format is first
                // converted to a 48000 Hz WAV with "_temp" added to its name, and that file is
                // deleted after a successful replace.
                if ((replacementExtension.ToLower().CompareTo(wavExtension) != 0) &&
                    (replacementExtension.ToLower().CompareTo(".aif") != 0) &&
                    (replacementExtension.ToLower().CompareTo(".aiff") != 0))
                {

                    usingTemp = true;
                    Logging.LogString("Input file not Aiff or wav file. Converting to wav");

                    Logging.LogString("Converting " + audioSource + " to wave file");


                    Logging.LogString("Creating 16 bit wave file");

                    replacementSource = Path.GetDirectoryName(audioSource) + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(audioSource) + "_temp.wav";
                    Logging.LogString("tempOutput :" + replacementSource + " Exists =" + File.Exists(replacementSource));

                    replaceResult = AudioExtractWrapper.ConvertToWav(audioSource, replacementSource, targetSampleRate);
                    Logging.LogString(" ConvertToWav result = " + replaceResult);

                    // A failed conversion returns false before outputfilename is set.
                    if (replaceResult != 0)
                    {
                        return false;
                    }
                }

                // new file name;
                outputfilename = Path.GetDirectoryName(audioSource) + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(audioSource) + movExtension;
                // call the video library replace function
                replaceResult = AudioExtractWrapper.ReplaceAudioMov(videoSource, replacementSource, outputfilename);

                Logging.LogString("\nV:" + videoSource + ", A:" + replacementSource + ", O:" + outputfilename);
                Logging.LogString("Replace audio result =" + replaceResult);
                // check the result
                if (replaceResult != 0)
                {
                    Logging.LogString("Replace Audio failed" + replaceResult);
                    return false;
                }
                else
                {
                    // copy over the timestamps;
                    DateTime originalCreation = System.IO.File.GetCreationTime(videoSource);
                    // The new file takes the camera clip's creation and last-write times; only the
                    // mov branch copies them.
                    System.IO.File.SetCreationTime(outputfilename, originalCreation);
                    DateTime originalModified = System.IO.File.GetLastWriteTime(videoSource);
                    System.IO.File.SetLastWriteTime(outputfilename, originalModified);

                    // cleanup
                    if (usingTemp == true)
                    {
                        // A failed delete is only logged, and the replace still counts as a
                        // success.
                        try
                        {
                            Logging.LogString("Deleteing temp file");
                            System.IO.File.Delete(replacementSource);
                        }
                        catch
                        {
                            Logging.LogString("Error deleting temp file");
                        }
                    }
                }
            }
            else if ((extension.ToLower().CompareTo(aviExtension) == 0))
            {
                Logging.LogString("-----Avi file------");

                // For avi only WAV goes in as it is. Other audio is converted into a .wav with the
                // same base name beside it, with no "_temp" suffix and no delete afterwards.
                if (replacementExtension.ToLower().CompareTo(wavExtension) != 0)
                {
                    Logging.LogString("Converting " + audioSource + " to wave file");

                    replacementSource = Path.GetDirectoryName(audioSource) + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(audioSource) + ".wav";
                    Logging.LogString("\ntempOutput :" + replacementSource + " Exists =" + File.Exists(replacementSource));
                    replaceResult = AudioExtractWrapper.ConvertToWav(audioSource, replacementSource, targetSampleRate);
                    Logging.LogString("\nConvertToWav result = " + replaceResult);
                    if (replaceResult != 0)
                    {
                        return false;
                    }
                }
                // new file name;
                outputfilename = Path.GetDirectoryName(audioSource) + Path.DirectorySeparatorChar + Path.GetFileNameWithoutExtension(audioSource) + aviExtension;

                // call the video library replace function
                replaceResult = AudioExtractWrapper.ReplaceAudioAvi(videoSource, replacementSource, outputfilename, 1);

                // Unlike the mov branch, avi output gets no timestamp copy.
                Logging.LogString("V:" + videoSource + ", A:" + replacementSource + ", O:" + outputfilename);
                Logging.LogString("Replace audio result =" + replaceResult);
                // check the result
                if (replaceResult != 0)
                {
                    Logging.LogString("Replace Audio failed" + replaceResult);
                    return false;
                }
            }
            else
            {
                Logging.LogString("Not avi or mov file");
                return false;
            }

            return true;
        }

        /// <summary>
        /// Last stage, run per event group. It collects the group's recordings as master audio with
        /// start and stop in seconds. For every event whose uid is a camera clip, it tests each
        /// master for overlap, records the cuts in a SliceTable and has the master subclip itself.
        /// Each cut's name, or an error text, is appended to the clip's OutputName on its own line
        /// and entered in the report; returns -4 on cancel after closing the report, else 0.
        /// </summary>
        public int sliceAudioFile()
        {
            Logging.LogString("------Slicing audio----");

            int fileProcessedCount = 0;
            int totalNumberOfEvents = 0;

            // count the number of events (there should be a method for this, but there is not) could be used in the loop below;
            foreach (HydraEventGroup group in rawHydraResults.eventGroupResults)
            {
                // The total sets each event's share of the stage; 20 points over 8 events gives
                // 2.5 per event. With zero events, the loops below don't run.
                totalNumberOfEvents = totalNumberOfEvents + group.numEvents;
            }

            Logging.LogString("maximum number of events =" + totalNumberOfEvents);

            // Kept so each event's progress is measured from the stage start.
            double localProgressBase = progressBase; // save this for final
            int runningTotal = 0;
            double progressPerEvent = progressSize / totalNumberOfEvents;
            foreach (HydraEventGroup group in rawHydraResults.eventGroupResults) // slice up the video files
            {

                // check for cancel;
                if (workerThread.CancellationPending == true) // user cancel check
                {
                    Logging.LogString("User cancelled");
                    reportFile.closeFile();
                    // close the log if we are doing that
                    return (-4);
                }
                // up one record
                fileProcessedCount = fileProcessedCount + 1;

                // Masters are rebuilt for each group, so a clip is only cut against recordings in
                // the same group.
                List<MasterAudioElement> masterAudioElementList = new List<MasterAudioElement>();

                // build the pertinant data into a memorylayout
                foreach (HydraEvent hydraEvent in group.eventResults)
                {
                    // check for cancel;
                    if (workerThread.CancellationPending == true) // user cancel check
                    {
                        Logging.LogString("User cancelled");
                        reportFile.closeFile();
                        // close the log if we are doing that
                        return (-4);
                    }

                    // find the matching filepair
                    
                    filePair pair = findAudioFilePair(hydraEvent.UUID);
                    // Only recordings become masters; camera-clip events fall through here.
                    if (pair != null)
                    {
                        Logging.LogString("Master audio File: " + pair.mediaFileName + " , " + hydraEvent.UUID);

                        // store it to some local records;
                        MasterAudioElement element = new MasterAudioElement();
                        element.uid = hydraEvent.UUID;
                        // Hydra event starts are in frames at FrameRate (30), so dividing by FrameRate
                        // gives seconds. Example: start 900 is 30 s.
                        element.start = ((double)hydraEvent.start / FrameRate);
                        // The recording's span on the shared timeline: its start plus the pair's
                        // audioLengthSec.
                        element.stop = element.start + pair.audioLengthSec;
                        element.mediaFileName = pair.mediaFileName;
                        element.audioFileName = pair.mediaFileName;

                        masterAudioElementList.Add(element);
                    }
                }

                // Second pass over the same events: each event advances progress, but only camera
                // clips produce cuts.
                foreach (HydraEvent hydraEvent in group.eventResults)
                {


                    SliceTable sliceRecords = new SliceTable();
                    runningTotal++;
                    // Progress is set after the increment, so the first event already reports base
                    // plus one share.
                    this.progressBase = (runningTotal * progressPerEvent) + localProgressBase;
                    workerThread.ReportProgress((int)(progressBase));

                    // check for cancel;
                    if (workerThread.CancellationPending == true) // user cancel check
                    {

                        reportFile.closeFile();
                        // close the log if we are doing that


                        return (-4);
                    }

                    // loop through slice records and  determine if they overlap with each master audio element
                    // create a factory of objects; update the table in the appropriate row.

                    int recordsOutput = 0; // start at zero clip for this master.

                    // find the media filename (this is used to name the output audio file, contained in the
                    // audio file list
                    DataRow dataRow = findAudioDataRow(hydraEvent.UUID, this.mediaFileList);
                    filePair mediaFilePair = findFilePair(hydraEvent.UUID, this.mediaFileList);
                    // Only events whose id belongs to a camera clip find a row; events for
                    // recordings get no slices. dataRow and mediaFilePair come from the same list
                    // and id, so a found row means the pair was found too.
                    if (dataRow != null)
                    {
                        // start clean;
                        Logging.LogString("File Found : " + mediaFilePair.mediaFileName);
                        // Cleared once per clip so the names below start fresh, joined by
                        // newlines.
                        dataRow["OutputName"] = "";

                        // Each master in the group is tested, so one clip can give several cuts,
                        // one per overlapping recording.
                        for (int masterIndex = 0; masterIndex < masterAudioElementList.Count; masterIndex++)
                        {
                            Logging.LogString("Cutting/Replacing audio :" + (string)dataRow["FileName"]);
                            // check for cancel;
                            if (workerThread.CancellationPending == true) // user cancel check
                            {
                                Logging.LogString("Cancel pressed");
                                reportFile.closeFile();
                                // close the log if we are doing that
                                return (-4);
                            }



                            String extension = Path.GetExtension(masterAudioElementList[masterIndex].mediaFileName);
                            // create the sliced filenames.
                            string slicedVideo_AudioOnlyFilename;
                            string slicedVideoFilename;

                            // determine if there is an overlap;
                            double startTime = 0;
                            double endTime = 0;

                            // The clip's span in seconds on the same timeline as the masters:
                            // event start 600 gives 20 s, and with audioLengthSec 10 the span is
                            // 20–30 s.
                            double segmentStart = ((double)hydraEvent.start / FrameRate);
                            double segmentEnd = segmentStart + mediaFilePair.audioLengthSec;

                            // call the function to check for overlap;
                            if (masterAudioElementList[masterIndex].clipStartEnd(segmentStart, segmentEnd, ref startTime, ref endTime))
                            {
                                // Both names are built for every overlap; the UseLongName column
                                // read below picks one.
                                slicedVideo_AudioOnlyFilename = MakeAudioFilename(dataRow["FileName"].ToString(), masterAudioElementList[masterIndex].mediaFileName, extension, false);
                                slicedVideoFilename = MakeAudioFilename(dataRow["FileName"].ToString(), masterAudioElementList[masterIndex].mediaFileName, extension, true);

                                // Yes there is overlap.

                                sliceRecords.AddDataRow(masterIndex,
                                        dataRow["FileName"].ToString(),
                                        masterAudioElementList[masterIndex].mediaFileName,
                                        segmentStart,
                                        segmentEnd,
                                        slicedVideo_AudioOnlyFilename,
                                        slicedVideoFilename);
                            }
                            else
                            {
                                //no overlap - so ignore
                                Logging.LogString(masterAudioElementList[masterIndex].audioFileName + " Master audio and clip do not overlap");
                            }
                        }
                    }




                    // check for cancel;
                    if (workerThread.CancellationPending == true) // user cancel check
                    {
                        Logging.LogString("Cancel pressed");
                        reportFile.closeFile();
                        // close the log if we are doing that
                        return (-4);
                    }


                    int resampleBit;
                    // LimitBitResolution is passed to subclip as 1 or 0.
                    if (userOptions.LimitBitResolution == true)
                    {
                        resampleBit = 1;
                    }
                    else
                    {
                        resampleBit = 0;
                    }

                    // Now slice and replace audio.
                    for (int sliceCount = 0; sliceCount < sliceRecords.Rows.Count; sliceCount++)
                    {
                        // MasterClip is used as an index into the masterAudioElementList built
                        // above for this group.
                        bool useLongName = (bool)sliceRecords.Rows[sliceCount]["UseLongName"];
                        Int32 SlicedAudioIndex = (Int32)sliceRecords.Rows[sliceCount]["MasterClip"];
                        double Start = (double)sliceRecords.Rows[sliceCount]["StartTime"];

                        double End = (double)sliceRecords.Rows[sliceCount]["EndTime"];
                        string outputname = "";
                        if (useLongName == true)
                        {
                            outputname = (String)sliceRecords.Rows[sliceCount]["LongName"];
                        }
                        else
                        {
                            outputname = (String)sliceRecords.Rows[sliceCount]["ShortName"];
                        }

                        // The master writes the cut itself; false leaves an error text in the row
                        // instead of a name.
                        bool slicingResult = masterAudioElementList[SlicedAudioIndex].subclip(Start, End, outputname, resampleBit);

                        if (slicingResult)
                        {
                            Logging.LogString("ReplaceAudio =" + userOptions.ReplaceAudio.ToString());
                            // if wanted - replace the audio segment with the new one;
                            if (userOptions.ReplaceAudio == true)
                            {
                                // progress reporting
                                raiseMessageEvent(Properties.Resources.AudioReplacementString + "\n" + Path.GetFileName(outputname));

                                // replace audio
                                Logging.LogString("Attemping to replace audio");
                                String replacedVideoName = "";
                                // On success the new video's name is listed; if the replace fails,
                                // the cut audio's name is listed instead.
                                bool replaceResult = ReplaceAudio((string)dataRow["FileName"], outputname, ref replacedVideoName);

                                // replace the audio file with the new one.
                                if (replaceResult)
                                {
                                    Logging.LogString("replace audio succeeded. New filename = " + replacedVideoName);
                                    outputname = replacedVideoName;
                                }
                                else
                                {
                                    Logging.LogString("Replace audio failed");
                                }
                            }
                            // Names after the first go on new lines, so two overlapping recordings
                            // give "clip_mov_from_a.wav\nclip_mov_from_b.wav".
                            if (recordsOutput != 0)
                            {
                                dataRow["OutputName"] = (string)dataRow["OutputName"] + "\n";
                            }

                            dataRow["OutputName"] = (string)dataRow["OutputName"] + Path.GetFileName(outputname);
                            reportFile.addSyncEntry((string)dataRow["FileName"], outputname, true);
                            recordsOutput++;
                        }
                        else
                        {
                            Logging.LogString("Error generating subclip");
                            if (recordsOutput != 0)
                            {
                                dataRow["OutputName"] = (string)dataRow["OutputName"] + "\n";
                            }
                            // A failed cut still counts, so later names stay on separate lines; no
                            // report entry is added for it.
                            dataRow["OutputName"] = (string)dataRow["OutputName"] + Properties.Resources.SliceErrorString;
                            recordsOutput++;
                        }

                        Logging.LogString("FileCount :" + recordsOutput.ToString());
                        if (recordsOutput > 0)
                        {
                            Logging.LogString("Output Filename: " + (string)dataRow["OutputName"]);
                        }
                        // check for cancel;
                        if (workerThread.CancellationPending == true) // user cancel check
                        {
                            Logging.LogString("Cancel pressed");
                            reportFile.closeFile();
                            // close the log if we are doing that
                            return (-4);
                        }
                    }
                }
            }
            // Reached when every group is done; mainProcess then flags the selected rows left
            // without output.
            return 0;
        }
    };
}
