/*
 * Main window of a project editor that keeps a table of audio and video files, saves and loads it
 * as a project file, and runs a background job over it with the options chosen in the window's
 * check boxes. The file table is bound to the list view, and the add, remove, drop, load and save
 * handlers all change that one table. Convert saves the project, builds a processor from the table
 * and an options snapshot, and runs it on a BackgroundWorker whose messages, progress and
 * completion are brought back to the window's dispatcher. A separate background thread checks an
 * appcast feed for a newer build when the window opens. Option check boxes are written to
 * application settings on every click and read back in the constructor.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Data;
using System.Windows.Documents;
using System.Windows.Shapes;
using System.Data;
using System.Diagnostics;
using System.ComponentModel;
using DotNetWrappers;
using System.Reflection;
using System.Management;
using Microsoft.Win32;
using System.Net;
using System.Xml;
using System.IO;
using System.Threading;

namespace DE
{
/// <summary>
/// Interaction logic for Window1.xaml
/// </summary>
public partial class Window1 : Window
{
	/// <summary>
	/// Project path without its extension; saveFile and the window title add productExtension to
	/// it.
	/// </summary>
	private string filebaseName;

	private FileTable projectFiles;
	/// <summary>
	/// Replaced by a new worker on each convert; cancelButton_Click reads it, and that button is
	/// only shown after a convert has set it.
	/// </summary>
	private BackgroundWorker workerThread;

    private Thread releaseNoteThread;
    private string filterString = Properties.Resources.ProjectFilterString;
    private string productName = Properties.Resources.DualEyes;
    private string productExtension = Properties.Resources.ProjectExtension;


    /// <summary>
    /// Filled by CheckForUpdates on the release-note thread through its ref parameters;
    /// DisplayReleaseForm then reads appcast for the release-notes link.
    /// </summary>
    private string appCastString;
    private bool appCastFound = false;
    private XmlDocument appcast;

    private string CancelMessage = Properties.Resources.CancelString;

    DaysLeft checkDate;
    ReleaseNotesForm releaseNotes;
    bool showedDaysLeft = false;

    public int OutputDirectoryFlag = 0;
    public string OutputDirectoryString = null;

    /// <summary>
    /// Takes a snapshot of the check boxes and output settings at call time, so a running job is
    /// not affected by later changes to the window.
    /// </summary>
    public ProgramOptions getOptions()
    {
        ProgramOptions returnOptions = new ProgramOptions();

        returnOptions.CorrectDrift = (bool)CorrectClockDrift.IsChecked;
        returnOptions.LevelAudio = (bool)LevelAudio.IsChecked;
        returnOptions.TryHard = (bool)TryHard.IsChecked;
        returnOptions.UsingExistingTemp = (bool)UseExistingTemp.IsChecked;
        returnOptions.ReplaceAudio = (bool)ReplaceAudio.IsChecked;
        returnOptions.ChronoOrder = (bool)ChronoOrder.IsChecked;
        returnOptions.LimitBitResolution = (bool)LimitBitResolution.IsChecked;
        returnOptions.EnableMultiProcessors = (bool)EnableMultipleProcessors.IsChecked;
        returnOptions.OutputDirectoryFlag = this.OutputDirectoryFlag;
        returnOptions.OutputDirectoryString = this.OutputDirectoryString;
        returnOptions.ProjectName = this.filebaseName;

		return returnOptions;
    }


    /// <summary>
    /// Writes every option to user settings and saves at once; called on each check box click, on
    /// reset and after the output directory dialog.
    /// </summary>
    public void SaveProgramOptions()
    {
        Properties.Settings.Default.ClockDrift = (bool)CorrectClockDrift.IsChecked;
        Properties.Settings.Default.LevelAudio = (bool)LevelAudio.IsChecked;
        Properties.Settings.Default.TryHard = (bool)TryHard.IsChecked;
        Properties.Settings.Default.ReuseFiles = (bool)UseExistingTemp.IsChecked;
        Properties.Settings.Default.ReplaceAudio = (bool)ReplaceAudio.IsChecked;
        Properties.Settings.Default.ChronoOrder = (bool)ChronoOrder.IsChecked;
        Properties.Settings.Default.LimitBitResolution = (bool)LimitBitResolution.IsChecked;
        Properties.Settings.Default.EnableMultiProcessors = (bool)EnableMultipleProcessors.IsChecked;
        Properties.Settings.Default.OutputFileBehavior = this.OutputDirectoryFlag;
        Properties.Settings.Default.CustomLocation = this.OutputDirectoryString;
        Properties.Settings.Default.Save();
    }

    /// <summary>
    /// Reverse of SaveProgramOptions; it needs the controls to exist, so the constructor calls it
    /// after InitializeComponent.
    /// </summary>
    public void LoadProgramOptions()
    {
        CorrectClockDrift.IsChecked = Properties.Settings.Default.ClockDrift;
        LevelAudio.IsChecked = Properties.Settings.Default.LevelAudio;
        TryHard.IsChecked = Properties.Settings.Default.TryHard;
        UseExistingTemp.IsChecked = Properties.Settings.Default.ReuseFiles;
        ReplaceAudio.IsChecked = Properties.Settings.Default.ReplaceAudio;
        ChronoOrder.IsChecked = Properties.Settings.Default.ChronoOrder;
        LimitBitResolution.IsChecked = Properties.Settings.Default.LimitBitResolution;
        EnableMultipleProcessors.IsChecked = Properties.Settings.Default.EnableMultiProcessors;
        this.OutputDirectoryFlag = Properties.Settings.Default.OutputFileBehavior;
        this.OutputDirectoryString = Properties.Settings.Default.CustomLocation;
    }
        



	/// <summary>
	/// Setting the base path also retitles the window, e.g. a base of C:\Video\clip gives the
	/// product name, " - ", then C:\Video\clip followed by the project extension.
	/// </summary>
	public string filebase {
		get { return filebaseName; }
		set { filebaseName = value; 
			Title = productName + " - " + filebaseName + productExtension; }
	}

	/// <summary>
	/// The update check starts first, so the download runs while the window is being built.
	/// </summary>
	public Window1 ()
	{
        Logging.LogString("Starting release note thread");
 		releaseNoteThread = new Thread(new ThreadStart(DisplayReleaseForm));
		// WPF windows need an STA thread, and the release notes form is created and shown on this
		// thread, not the main one.
		releaseNoteThread.SetApartmentState(ApartmentState.STA);
		// As a background thread it does not keep the process alive after the main window closes.
		releaseNoteThread.IsBackground = true;
		releaseNoteThread.Start();

        Logging.LogString("Thread started, creating DaysLeft Object");

        InitializeComponent();
        checkDate = new DaysLeft();
    

        projectFiles = new FileTable();
		// A binding with no path uses the DataContext itself, so the list's items are the file
		// table's rows and follow every add or remove.
		System.Windows.Data.Binding bindObject;
		bindObject = new System.Windows.Data.Binding();
		fileList.DataContext = projectFiles;
		fileList.SetBinding(ListView.ItemsSourceProperty, bindObject);
        LoadProgramOptions();
	}
    //
    // Check for Updates using a COMPLETE different thread of execution. We
    // have to use Dispatch to make sure the form gets created in the GUI main loop
    //
    private void DisplayReleaseForm()
    {
        // Both ref arguments are the window's own fields, so the parsed feed stays available for
        // the release-notes lookup below.
        bool updatesFound = CheckForUpdates(ref appCastString, ref appcast);
        if (updatesFound)
        {
            XmlElement releaseNotesLink = (XmlElement)appcast.SelectSingleNode(".//releaseNotesLink");
            string releaseNotesURL = releaseNotesLink.InnerText;
            ReleaseNotesForm releaseNotes = new ReleaseNotesForm(releaseNotesURL);
            releaseNotes.ShowDialog();
        }
    }

    /// <summary>
    /// Returns true only when the feed downloads, parses and its enclosure's appcast:version is a
    /// larger integer than the Build resource; e.g. version 120 against build 118 gives true, and
    /// 118 against 118 gives false.
    /// </summary>
    private bool CheckForUpdates(ref string localAppCastString, ref XmlDocument localAppCast)
    {
        WebClient wclient = new WebClient();
        Logging.LogString("Checking for updates from menu");
        Uri appCastURL = new Uri(Properties.Resources.AppCastURL);
        byte[] firstResults = null;
        try
        {
            firstResults = wclient.DownloadData(appCastURL);
        }
        catch (Exception e)
        {
            Logging.LogString(e.Message);
            // A network failure means no update is reported, and the feed fields keep their
            // previous values.
            return false;
        }
        try
        {
            localAppCast = new XmlDocument();
            // With no resolver, external DTDs or entities named in the downloaded XML are not
            // fetched.
            localAppCast.XmlResolver = null;
            localAppCastString = System.Text.Encoding.UTF8.GetString(firstResults);


            localAppCast.LoadXml(localAppCastString);


            XmlElement enclosure = (XmlElement)localAppCast.SelectSingleNode(".//enclosure");
            string version = enclosure.GetAttribute("appcast:version");
            Logging.LogString("AppCast version: " + enclosure.GetAttribute("appcast:version") + "\n");

            // Convert.ToInt32 throws on a missing or non-numeric attribute; that lands in the
            // catch below and is treated as no update.
            int lookupVersion = Convert.ToInt32(version);
            int currentVersion = Convert.ToInt32(Properties.Resources.Build);

            if(lookupVersion > currentVersion)
            {
                XmlElement releaseNotesLink = (XmlElement)localAppCast.SelectSingleNode(".//releaseNotesLink");

                string urlString= releaseNotesLink.InnerText;

                XmlElement downloadLink = (XmlElement)localAppCast.SelectSingleNode(".//link");
 
            

                string downloadURLString = downloadLink.InnerText;

                return true;
            }
            else
            {
                return false;
            }

        }
        catch (Exception e)
        {
            // XML error ignore
            Logging.LogString("*****************\n");
            Logging.LogString("* AppCast Error *\n");
            Logging.LogString(e.ToString() + "\n");
            Logging.LogString("*****************\n");
            return false;
        }
    }

    //
    // The GUI callbacks go through this routine.  Lets check it out!
    private void sendMessage(object sender, string message)
    {

        object[] args = new object[1] { message };

        messageSender showMessage = new messageSender(processMessage);

        this.Dispatcher.Invoke(showMessage, args);
    }
/// <summary>
/// Here's the next GUI Call
/// </summary>
/// <param name="message"></param>
    private void processMessage(string message)
    {
        messageBox.Text = message;
    }
 
/// <summary>
/// Lets display some good looking progress on the GUI
/// </summary>
/// <param name="sender"></param>
/// <param name="e"></param>
    protected void progressChangedHandler (object sender, ProgressChangedEventArgs e)
	{
        // BackgroundWorker raises ProgressChanged on the thread that started it, here the UI
        // thread, so the bar can be set directly.
        processingProgress.Value = e.ProgressPercentage;
	}

    #region GUI Callbacks
    private void convertButton_Click(object sender, RoutedEventArgs e)
    {
        // The project is written to disk before each run; a failed save shows a message, but the
        // run still goes on.
        saveFile();

        // Cancel anything that's going on
        HydraNativeMethods.CancelHydra(0);  // Cancel/Cleanup existing Workflow
        workerThread = new BackgroundWorker();



        // The processor gets the same table the list shows, so changeProgramState locks the list
        // and menu while the job runs.
        DualEyesProcessor hydra = new DualEyesProcessor(workerThread, projectFiles, this.getOptions(), filebase);

		hydra.messageEvent += new messageDelegate(this.sendMessage);

		workerThread.WorkerReportsProgress = true;
        workerThread.WorkerSupportsCancellation = true;

        workerThread.DoWork += new DoWorkEventHandler(hydra.mainProcess);
        workerThread.ProgressChanged += new ProgressChangedEventHandler(progressChangedHandler);
        workerThread.RunWorkerCompleted += new RunWorkerCompletedEventHandler(RunWorkerCompleted);

        // The window must be in the Progress state before the job starts, so the cancel button
        // exists as soon as work begins.
        changeProgramState(visualState.Progress);

		workerThread.RunWorkerAsync();  // Start The DE Work! no args needed
	}

    private void RunWorkerCompleted(Object sender, RunWorkerCompletedEventArgs e)
	{

        // Returns the window to its normal state through the dispatcher, whichever thread raises
        // the completion event.
        object[] myargs = new object[1] { visualState.Normal };
        stateChangeRequest hydraSaysItsDone = new stateChangeRequest(changeProgramState);
        this.Dispatcher.Invoke(hydraSaysItsDone, myargs);
	}

    /// <summary>
    /// Progress and Normal are mirror images; the message box stays visible in both, so the last
    /// job message is still shown after the run ends.
    /// </summary>
    private void changeProgramState(visualState state)
    {
        switch (state)
        {
            case visualState.Progress:
                {
                // Display Progress, Show Cancel Button
                processingProgress.Visibility = Visibility.Visible;
                messageBox.Visibility = Visibility.Visible;
                convertButton.Visibility = Visibility.Hidden;
                cancelButton.Visibility = Visibility.Visible;
                // Editing the file list and using the menu are blocked during a run so the table
                // the worker reads does not change underneath it.
                addAudio.IsEnabled = false;
                dropAudio.IsEnabled = false;
                fileList.IsEnabled = false;
                menu1.IsEnabled = false;
                    break;
                }
            case visualState.Normal:
                {
                processingProgress.Visibility = Visibility.Hidden;
                messageBox.Visibility = Visibility.Visible;
                convertButton.Visibility = Visibility.Visible;
                cancelButton.Visibility = Visibility.Hidden;
                addAudio.IsEnabled = true;
                dropAudio.IsEnabled = true;
                fileList.IsEnabled = true;
                menu1.IsEnabled = true;
                    break;
                }
        }



    }


    /// <summary>
    /// Add Button/Image will invoke file open dialog
    /// box,  Adds file(s) to list
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void addAudio_Click(object sender, RoutedEventArgs e)
	{
		// The dialog's return value is not checked; on cancel FileNames is empty and the loop adds
		// nothing.
		Microsoft.Win32.OpenFileDialog dlg = new Microsoft.Win32.OpenFileDialog();
		dlg.Title = productName + Properties.Resources.AddFileTitleString;
		dlg.Multiselect = true;
		// Opens in the folder of the current project, taken from filebase.
		dlg.InitialDirectory = System.IO.Path.GetDirectoryName(filebase);
		dlg.ShowDialog();
		string [] result = dlg.FileNames;

		if (result.Length > 0) {
			foreach (string filename in result) {
				projectFiles.Add_File(filename);
			}
		}
	}


    /// <summary>
    /// Remove selected elements 
    /// 
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void dropAudio_Click(object sender, RoutedEventArgs e)
    {
        // With nothing selected the user gets the resource error message and the table is left as
        // it is.
        int numSelected = fileList.SelectedItems.Count;
        if (numSelected == 0)
        {
            MessageBox.Show(Properties.Resources.AddErrorString);
            return;
        }

        if (numSelected == 1)
        {
            int index = fileList.SelectedIndex;
            if (index == -1)
                return;
            projectFiles.Remove_File(index);

        }
        else if (numSelected > 1)
        {
            // Rows are gathered first and removed afterwards, because removing rows while walking
            // SelectedItems would change the collection being enumerated.
            List<DataRow> rowsToDelete = new List<DataRow>();
            foreach (DataRowView row in fileList.SelectedItems)
            {
                DataRow deleteMe = row.Row;
                rowsToDelete.Add(deleteMe);
            }
            foreach (DataRow deleteItem in rowsToDelete)
            {
                projectFiles.Rows.Remove(deleteItem);
            }

        }

    }

    /// <summary>
    /// Drops only the extension, keeping the folder, e.g. C:\Video\clip.xml becomes C:\Video\clip.
    /// </summary>
    private string filebaseFromFilename(string filename)
	{
		return System.IO.Path.GetDirectoryName(filename) + System.IO.Path.DirectorySeparatorChar + System.IO.Path.GetFileNameWithoutExtension(filename);
	}

    private void MenuItem_New_Click(object sender, System.Windows.RoutedEventArgs e)
    {
        Properties.Settings myDefaults = Properties.Settings.Default;

        string vidDir;
        string newFile;

        // The saved setting value "Default" means the user's documents folder.
        if(myDefaults.ProjectDir.CompareTo("Default") == 0)
        {
            vidDir = Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
        }
        else
        {
            vidDir = myDefaults.ProjectDir;
        }

        // A saved folder that no longer exists also falls back to the documents folder.
        if (!Directory.Exists(vidDir))
        {
            vidDir = Environment.GetFolderPath(System.Environment.SpecialFolder.Personal); 
        }


        int index=0;

        // Finds the first unused numbered project name; if numbers 1 and 2 already exist in the
        // folder, index ends at 3.
        do
        {
            index++;
            newFile = vidDir + System.IO.Path.DirectorySeparatorChar + Properties.Resources.DEPrefix + index.ToString() + Properties.Resources.ProjectExtension;
        }
        while (File.Exists(newFile));



     

        myDefaults.ProjectDir = vidDir;
        myDefaults.Save();


         Microsoft.Win32.SaveFileDialog saveDialog = new Microsoft.Win32.SaveFileDialog();
            saveDialog.CheckPathExists = true;
            saveDialog.CreatePrompt = false;
            saveDialog.InitialDirectory = vidDir;
            saveDialog.FileName = System.IO.Path.GetFileName(newFile);
            saveDialog.AddExtension = true;
            saveDialog.ValidateNames = true;

            saveDialog.Title = "New DualEyes Project";
            saveDialog.Filter = "DualEyes (*.xml) | *.xml";
            
            bool? result = saveDialog.ShowDialog();

            // A closed or cancelled dialog leaves the current project untouched.
            if (result == null || result == false)  // Cancel
                return;

            string projectName = saveDialog.FileName;

            // The remembered folder becomes the one the user actually chose, which may differ from
            // the suggested one.
            DE.Properties.Settings.Default.ProjectDir = System.IO.Path.GetDirectoryName(projectName);
            DE.Properties.Settings.Default.Save();

            try
            {

                FileInfo vidinfo = new FileInfo(projectName);

                // A new project only empties the table and renames the window; nothing is written
                // until a save or a convert.
                projectFiles.Clear();
                filebase = this.filebaseFromFilename(projectName);

            }
            catch (Exception xcpt)
            {
                MessageBox.Show(xcpt.Message);
            }

    }

        #region Menu Callbacks
        private void MenuItem_Load_Click(object sender, System.Windows.RoutedEventArgs e)
        {

            Microsoft.Win32.OpenFileDialog dlg = new Microsoft.Win32.OpenFileDialog();
            dlg.Filter = filterString;
            dlg.Title = productName + Properties.Resources.LoadFileTitleString;
            dlg.ValidateNames = true;
            dlg.Multiselect = false;
            dlg.InitialDirectory = System.IO.Path.GetDirectoryName(filebase);
            dlg.ShowDialog();
            string result;
            result = dlg.FileName;

            // An empty FileName means the dialog was cancelled.
            if (result == "") return;		// cancelled

            try {
                // If loading fails, the error is shown and filebase keeps pointing at the old
                // project.
                projectFiles.loadFile(result);
            }
            catch (System.Exception xcpt) {
                MessageBox.Show(Properties.Resources.ExceptionString + xcpt.Message);
                return;
            }

            filebase = this.filebaseFromFilename(result);
        }

        private void MenuItem_Save_As_Click(object sender, System.Windows.RoutedEventArgs e)
        {
            Microsoft.Win32.SaveFileDialog dlg = new Microsoft.Win32.SaveFileDialog();
            dlg.AddExtension = true;
            dlg.ValidateNames = true;
            dlg.Filter = filterString;

            dlg.Title = productName + Properties.Resources.SaveAsFileTitleString;
            dlg.InitialDirectory = System.IO.Path.GetDirectoryName(filebase);
            dlg.ShowDialog();
            string result;
            result = dlg.FileName;
            if (result == "") return;		// cancelled

            try {
                projectFiles.saveFile(result);
                // filebase is changed only after the save succeeds, so a failed Save As keeps the
                // old project path.
                filebase = this.filebaseFromFilename(result);
            }
            catch (System.Exception xcpt) {
                MessageBox.Show(Properties.Resources.ExceptionString + xcpt.Message);
            }
        }


    private void MenuItem_Save_Click(object sender, System.Windows.RoutedEventArgs e)
    {
        saveFile();
    }

    /// <summary>
    /// Returns 0 on success and -1 after showing the error; it saves to filebase plus the project
    /// extension with no dialog.
    /// </summary>
    private int saveFile()
    {
        string result = filebase + productExtension;
        try
        {
            projectFiles.saveFile(result);
            return 0;
        }
        catch (System.Exception xcpt)
        {
            MessageBox.Show(Properties.Resources.ExceptionString + xcpt.Message + "\n" + Properties.Resources.SaveErrorString);
            return -1;
        }

    }

    private void MenuItem_SetOutputDirectory_Click(object sender, System.Windows.RoutedEventArgs e)
    {
        Preferences fileBehavior = new Preferences();
        fileBehavior.setInitialState(this.OutputDirectoryString, this.OutputDirectoryFlag);
        bool? result = fileBehavior.ShowDialog();
        // Only an OK result copies the dialog's choice and saves it; cancel or close leaves both
        // output fields as they were.
        if (result != null)
        {
            if ((bool)result == true)
            {
                this.OutputDirectoryFlag = fileBehavior.radioButton;
                this.OutputDirectoryString = fileBehavior.directoryString;
                this.SaveProgramOptions();
            }
        }
    }


    #endregion

    private void fileList_Drop(object sender, System.Windows.DragEventArgs e)
    {
        if (e.Data.GetDataPresent(DataFormats.FileDrop)) {
            string[] fileArray = (string[])e.Data.GetData(DataFormats.FileDrop);

            foreach (string filename in fileArray) { 
                // Dropped folders are skipped; only paths that are not existing directories are
                // added.
                if (!Directory.Exists(filename)) // Ignore directories
                    projectFiles.Add_File(filename);
            }
        }
    }

    private void Window_ContentRendered(object sender, RoutedEventArgs e)
    {
        // The native call writes text into this 1024-byte buffer; the whole buffer is decoded,
        // trailing zero bytes included, only to be logged.
        byte[] results = new byte[1024];
        int mytest;
        mytest = HydraNativeMethods.DaysLeft(results);
        string charsWritten;

        charsWritten = Encoding.UTF8.GetString(results);

        Logging.LogString("Called Days left, Days = "+mytest.ToString());

        Logging.LogString(charsWritten);
        // The DaysLeft dialog decides whether the window stays open: false or no result closes it.
        bool? showResults = checkDate.ShowDialog();

        if(showResults != null)
        {
            if((bool)showResults == false)
            {
                this.Close();
                return;
            }
            else
            {
                // A native result of -2 is logged as an expired license and the window is closed.
                if (mytest == -2)
                {
                    Logging.LogString("License Expired");
                    this.Close();
                }
            }
        }
        else
        {
            this.Close();
            return;
        }



        // The dialog may name a project to open; in both cases its filename becomes the window's
        // project path.
        if (checkDate.loadFile){
            try{
                projectFiles.loadFile(checkDate.filename);
            }
            catch (System.Exception xcpt)
            {
                Logging.LogString("Error opening project File");
                MessageBox.Show(xcpt.Message + "\n"+Properties.Resources.DualEyesCloseString);
                this.Close();
            }

        }
        filebase = System.IO.Path.GetDirectoryName(checkDate.filename) + System.IO.Path.DirectorySeparatorChar + System.IO.Path.GetFileNameWithoutExtension(checkDate.filename);
    }

    private void cancelButton_Click(object sender, RoutedEventArgs e)
    {
        // CancelAsync only sets CancellationPending for the processor to poll; the native cancel
        // call runs alongside it.
        workerThread.CancelAsync(); // Let's Post a CancelAsync
        HydraNativeMethods.CancelHydra(1);
        messageBox.Text = CancelMessage;
    }

    private void MenuItem_Click(object sender, RoutedEventArgs e)
    {
        AboutWindow about = new AboutWindow();
        // The about box opens at the main window's top-left corner.
        about.Left = this.Left;
        about.Top = this.Top;
        about.ShowDialog();
    }

    private void MenuItem_Help(object sender, RoutedEventArgs e)
    {

        // Passes the folder of the executing assembly and a local page name to Utils.ShowWebPage
        // together with the web address.
        string runningPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location);


        Utils.ShowWebPage("http://www.vendor.example/help/dualeyes", runningPath, "howto_dualeyes.html");
    }

    /// <summary>
    /// This routine handles the display of the marks, and the
    /// simultaneous click of the column header
    /// </summary>
    /// <param name="sender"></param>
    /// <param name="e"></param>
    private void GridViewColumnHeader_Click(object sender, RoutedEventArgs e)
    {
        // Header click toggles the Process column: if every row is checked, all are cleared,
        // otherwise all are checked; e.g. three rows with one unchecked end with all three
        // checked.
        bool headerChecked = true;
        foreach (DataRow entry in projectFiles.Rows)
        {

            if ((bool)entry["Process"] == false)
                headerChecked = false;
        }

        // With an empty table headerChecked stays true and this loop has nothing to change.
        foreach (DataRow entry in projectFiles.Rows)
        {
            entry["Process"] = !headerChecked;
        }
    }
    //
    // Stubs needed to get MainWindow working.
    //
    private void fileList_SelectionChanged(object sender, SelectionChangedEventArgs e)
    {

    }

    private void buttonRibbon_SizeChanged(object sender, SizeChangedEventArgs e)
    {

    }
    //
    // Ok, here's the fun part.  This is the code that resizes the last column
    // to manage the overt width of the control.  We don't want to display any
    // NAN results, and we don't want to pass breakage to the rest of the control.
    //
    private void fileList_SizeChanged(object sender, SizeChangedEventArgs e)
    {
        // The last column takes the width the other columns leave, less a 10-pixel margin, and
        // never less than 40.
        double widthOfListView = fileList.ActualWidth;

        if (Double.IsNaN(widthOfListView)) // can't figure width
            return;

        double widthOfColumnsSoFar = 0;

        GridView gv = (GridView)fileList.View;

        double minimumColumnWidth = 40;

        int numColumns = gv.Columns.Count;

        for (int i = 0; i < numColumns - 1; i++)    // Don't count last column
            widthOfColumnsSoFar += gv.Columns[i].Width;


        // E.g. a 600-wide list whose other columns total 400 gives 190; with 450 the remainder is
        // exactly 40, which is not greater, so the minimum 40 is used.
        if ((widthOfListView - widthOfColumnsSoFar - 10) > minimumColumnWidth)
            gv.Columns[numColumns - 1].Width = widthOfListView - widthOfColumnsSoFar - 10;
        else gv.Columns[numColumns - 1].Width = minimumColumnWidth;
    }


    //
    // All the checkboxes will generate callbacks of this type.  We need to
    // write out to disk so we don't loose these settings
    //
    private void CheckBox_Click(object sender, RoutedEventArgs e)
    {
        // Every option click is saved right away, so settings survive a crash or an abnormal exit.
        SaveProgramOptions();
    }

    //
    // This method resets all options to their default values.
    //

    private void MenuItem_Reset(object sender, RoutedEventArgs e)
    {
        // Output directory settings and the multiple-processor box are not changed here; only
        // these seven boxes are cleared before saving.
        CorrectClockDrift.IsChecked = false;
        LevelAudio.IsChecked = false;
        TryHard.IsChecked = false;
        UseExistingTemp.IsChecked = false;
        ReplaceAudio.IsChecked = false;
        ChronoOrder.IsChecked = false;
        LimitBitResolution.IsChecked = false;
        SaveProgramOptions();
    }

    private void MenuItem_Exit(object sender, System.Windows.RoutedEventArgs e)
    {
        Logging.LogString("MenuItem Exit");
        this.Close();
    }

    #region Menu/Callbacks


    /// <summary>
    /// Same feed check as CheckForUpdates, but run on the UI thread and reported to the user:
    /// release notes when newer, a message when current.
    /// </summary>
    private void MenuItem_Check_Updates(object sender, System.Windows.RoutedEventArgs e)
    {
        WebClient wclient = new WebClient();
        Logging.LogString("Checking for updates from menu");
        Uri appCastURL = new Uri(Properties.Resources.AppCastURL);
        byte[] firstResults = null;
        try
        {
            firstResults = wclient.DownloadData(appCastURL);
        }
        catch (Exception e1)
        {
            Logging.LogString(e1.Message);

            MessageBox.Show("No updates found.  Network error :" + e1.Message);

        }
        // A parse error, a missing element or a non-numeric version is only logged here, and the
        // user gets no message.
        try
        {
            XmlDocument doc = new XmlDocument();
            doc.XmlResolver = null;

            string result = Encoding.UTF8.GetString(firstResults);


            doc.LoadXml(result);

            XmlElement enclosure = (XmlElement)doc.SelectSingleNode(".//enclosure");
            string version = enclosure.GetAttribute("appcast:version");
            Logging.LogString("AppCast version: " + enclosure.GetAttribute("appcast:version") + "\n");

            int lookupVersion = Convert.ToInt32(version);
            int currentVersion = Convert.ToInt32(Properties.Resources.Build);

            if (lookupVersion > currentVersion)
            {
                XmlElement releaseNotesLink = (XmlElement)doc.SelectSingleNode(".//releaseNotesLink");

                string urlString = releaseNotesLink.InnerText;

                XmlElement downloadLink = (XmlElement)doc.SelectSingleNode(".//link");

                string downloadURLString = downloadLink.InnerText;

                ReleaseNotesForm releaseNotes = new ReleaseNotesForm(urlString);
                releaseNotes.ShowDialog();
            }
            else
            {
                MessageBox.Show("DualEyes is up-to-date");

            }

        }
        catch (Exception e1)
        {
            // XML error ignore
            Logging.LogString("*****************\n");
			Logging.LogString("* AppCast Error *\n");
			Logging.LogString(e1.ToString() + "\n");
			Logging.LogString("*****************\n");
        }
        finally
        {
            // Logged on every path out of the parse block, whether it succeeded or failed.
            Logging.LogString("Checking for updates: finish\n");
        }
    }
    #endregion

    #endregion

}

/// <summary>
/// Maps a file type string to an icon path for the list: a first letter of "A" chooses audio, any
/// other letter chooses video.
/// </summary>
public class StringType2File : System.Windows.Data.IValueConverter
{
    public Object Convert(Object value,
       Type targetType, Object parameter, System.Globalization.CultureInfo culture)
    {
        String type = (String)value;

        string image="";
        // The value must be a non-empty string; Substring(0, 1) reads its first character.
        if (type.Substring(0, 1).CompareTo("A") == 0)
        {
            // A one-character value gives the plain icon and anything longer gives the warning
            // icon; e.g. "A" gives Audio.png, "Ax" gives warningAudio.png, "V" gives Video.png.
            if (type.Length == 1)
                image = "Resources\\Audio.png";
            else
                image = "Resources\\warningAudio.png";
        }

        else
        {
            if (type.Length == 1)
                image = "Resources\\Video.png";
            else
                image = "Resources\\warningVideo.png";
       }
        return image;
    }

    public Object ConvertBack(Object value,
       Type targetType, Object parameter,
       System.Globalization.CultureInfo culture)
    {
        // Binding back is not converted; the value is returned unchanged.
        return value;
    }
}

/// <summary>
/// Shows only the folder part of a file path in the list, e.g. C:\Video\clip.avi is shown as
/// C:\Video.
/// </summary>
public class Filaname2Dir : System.Windows.Data.IValueConverter
{
    public Object Convert(Object value,
       Type targetType, Object parameter, System.Globalization.CultureInfo culture)
    {
        String filename = (String)value;


        return System.IO.Path.GetDirectoryName(filename);
    }

    public Object ConvertBack(Object value,
       Type targetType, Object parameter,
       System.Globalization.CultureInfo culture)
    {
        // Returns the value unchanged; the folder shown cannot be turned back into the full path.
        return value;        
    }


}

}
