/*
 * Start-up dialog that asks the native licensing call how many days remain and then shows one of
 * three control groups: the license/buy/trial buttons, the new/open project choices, or a
 * name-and-location form for a new project. The outcome goes back to the opener through the
 * filename and loadFile properties, and setting DialogResult to true closes the window. loadFile
 * is true only when an existing project was opened. Choosing a project directory falls back to the
 * user's Personal folder when the saved ProjectDir is the literal "Default", and each accepted
 * choice writes the directory back to settings.
 */
using System;
using System.Runtime;
using System.Windows.Controls;
using System.Windows;
using System.Text;
using DotNetWrappers;
using System.IO;
using System.Collections.Generic;

namespace DE
{
    /// <summary>
    /// Interaction logic for DaysLeft.xaml
    /// </summary>
    public partial class DaysLeft : Window
    {
        /// <summary>
        /// Choice buttons and their labels, which selectPanel shows or hides as one group.
        /// </summary>
        List<Control> choicePanel;
        /// <summary>
        /// Controls of the new-project form: location, name, browse and start.
        /// </summary>
        List<Control> namePanel;

        private DE.Properties.Settings mySettings;

        private string privateFilename;
        public bool internalLoadFile;

        private enum PANEL_NAMES
        {
            DaysLeft,
            Project,
            NewProject
        };

        /// <summary>
        /// Result of the native days-left call. Any negative value keeps the license panel up, and
        /// -2 also stops the license and buy buttons from moving on to the project panel.
        /// </summary>
        private int days;

        public DaysLeft()
        {
            InitializeComponent();

            label1.Content = DE.Properties.Resources.VersionString.Replace("*build*", DE.Properties.Resources.Build);
  
            mySettings = DE.Properties.Settings.Default;
            loadFile = false;
            
            // Fixed 1024-byte buffer that the native call fills with a message. Unused bytes stay
            // zero, which is why the decoded text is trimmed of trailing NUL characters below.
            byte[] daysLeft_outstring = new byte[1024];
            
            choicePanel = new List<Control>();
            namePanel = new List<Control>();
            
            choicePanel.Add(newProjectButton);
            choicePanel.Add(newProjectLabel);
            choicePanel.Add(openProjectButton);
            choicePanel.Add(openProjectLabel);

            namePanel.Add(locationLabel);
            namePanel.Add(locationBox);
            namePanel.Add(projectLabel);
            namePanel.Add(projectNameBox);
            namePanel.Add(startButton);
            namePanel.Add(browseButton);
            
            days = HydraNativeMethods.DaysLeft(daysLeft_outstring);
            string temp = Encoding.UTF8.GetString(daysLeft_outstring);
            // With days of zero or more no panel is selected here, so the controls keep their XAML
            // visibility. A negative value other than -1 or -2 shows the license panel with no
            // message text.
            if (days < 0)
            {
                selectPanel(PANEL_NAMES.DaysLeft);
                // -2 hides the trial button, leaving only license and buy; -1 keeps all three.
                if (days == -2)
                {
                    textBox1.Text = temp.TrimEnd(new char[] { (char)0 });
                    trialButton.Visibility = Visibility.Hidden;
                }
                else if (days == -1)
                {
                    textBox1.Text = temp.TrimEnd(new char[] { (char)0 });
                }
            }
           
            // Runs whatever days holds, appending the NoQuicktime resource text on a new line
            // whenever the wrapper's check returns nonzero.
            if (AudioExtractWrapper.QuickTime_Installed() != 0)
            {
                textBox1.Text = textBox1.Text + "\n" + DE.Properties.Resources.NoQuicktime;
            }
        }


        private void setAllControls(List<Control> controlList, Visibility vis)
        {
            foreach (Control control in controlList)
            {
                control.Visibility = vis;
            }
        }

        /// <summary>
        /// Hides all three groups before showing the selected one, so at most one group is visible
        /// at a time.
        /// </summary>
        private void selectPanel(PANEL_NAMES selection)
        {
            setAllControls(choicePanel, Visibility.Hidden);
            setAllControls(namePanel, Visibility.Hidden);

            licenseButton.Visibility = Visibility.Hidden;
            buyButton.Visibility = Visibility.Hidden;
            trialButton.Visibility = Visibility.Hidden;
            
            if (selection == PANEL_NAMES.DaysLeft)
            {
                licenseButton.Visibility = Visibility.Visible;
                buyButton.Visibility = Visibility.Visible;
                trialButton.Visibility = Visibility.Visible;
            }
            
            else if (selection == PANEL_NAMES.Project)
            {
                foreach (Control control in choicePanel)
                {
                    control.Visibility = Visibility.Visible;
                }
            }
            
            else if (selection == PANEL_NAMES.NewProject)
            {
                foreach (Control control in namePanel)
                {
                    control.Visibility = Visibility.Visible;
                }
            }
        }

        private void openProjectButton_Click(object sender, RoutedEventArgs e)
        {
            Microsoft.Win32.OpenFileDialog dlg = new Microsoft.Win32.OpenFileDialog();
            string path;
        
            if (DE.Properties.Settings.Default.ProjectDir.CompareTo("Default")==0)
            path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
            else
            path = DE.Properties.Settings.Default.ProjectDir;

            dlg.InitialDirectory = path;
            dlg.Multiselect = false;
            dlg.Filter = "Dual Eyes Project (*.xml)| *.xml";
            
            dlg.ValidateNames = true;

            // Show open file dialog box
            bool? result = dlg.ShowDialog();

            // Process open file dialog box results 
            if (result.HasValue)
            {
                // Only an accepted dialog stores the file, sets loadFile, closes this window with
                // a true result and remembers the file's directory. Cancelling changes nothing.
                if (result.Value == true)
                {
                    filename = dlg.FileName;
                    loadFile = true;
                    this.DialogResult = true;
                    DE.Properties.Settings.Default.ProjectDir = System.IO.Path.GetDirectoryName(filename);
                    DE.Properties.Settings.Default.Save();
                }
            }
        }


        private void newProjectButton_Click(object sender, RoutedEventArgs e)
        {
            DE.Properties.Settings settings = DE.Properties.Settings.Default;

            string path;
            if (settings.ProjectDir.CompareTo("Default") == 0)
                path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
            else
                path = settings.ProjectDir;

            // Unlike opening, a saved directory that no longer exists is also replaced by the
            // Personal folder.
            if (!System.IO.Directory.Exists(path))
            {
                path = System.Environment.GetFolderPath(System.Environment.SpecialFolder.Personal);
            }

            locationBox.Text = path;

            int i = 0;
            string name;
      
            // Tries prefix + i + extension from i = 1 until a name is free. For example, if names
            // 1 and 2 already exist in the folder, i ends at 3.
            do
            {
                ++i;
                name = path + System.IO.Path.DirectorySeparatorChar + DE.Properties.Resources.DEPrefix + i.ToString() + DE.Properties.Resources.ProjectExtension;
            } while (System.IO.File.Exists(name));
  
            // Saved before the save dialog appears, so the resolved directory is kept even if the
            // user then cancels.
            settings.ProjectDir =path;
            settings.Save();
            
            // The suggested name only fills projectNameBox; the save dialog below starts in the
            // same directory but is not given this name.
            projectNameBox.Text=DE.Properties.Resources.DEPrefix + i.ToString() +DE.Properties.Resources.ProjectExtension;
            
            Microsoft.Win32.SaveFileDialog Dialog;

            Dialog=new Microsoft.Win32.SaveFileDialog();

            Dialog.CheckPathExists=true;
            Dialog.CreatePrompt=false;

            Dialog.InitialDirectory=path;

            Dialog.AddExtension=true;
            Dialog.ValidateNames=true;
            Dialog.Title="New DualEyes Project";
            Dialog.Filter="DualEyes (*.xml) | *.xml";
          
            bool? DResult;

            DResult=Dialog.ShowDialog();

            // A null or false result means the dialog was cancelled, and filename and DialogResult
            // stay untouched.
            if (!DResult.HasValue)
                return;

            if (!DResult.Value)
                return;

            string Filename;
            Filename=Dialog.FileName;

            // loadFile stays false on this path, which tells the opener the file is new rather
            // than opened.
            this.filename=Filename;
            
            // remember the last project dir. 
           
            DE.Properties.Settings.Default.ProjectDir=System.IO.Path.GetDirectoryName(Filename);
            DE.Properties.Settings.Default.Save();
            
            // Constructing FileInfo checks the path and throws for malformed or too-long names. In
            // that case the message is shown, DialogResult stays unset and the window stays open.
            try
            {
                FileInfo fI=new FileInfo(filename);
                
                this.DialogResult=true;
            }
            catch (Exception myE)
            {
               MessageBox.Show(myE.Message);                            
            }
        }
        

      
        private void browseButton_Click(object sender, RoutedEventArgs e)
        {
            System.Windows.Forms.FolderBrowserDialog fbd = new System.Windows.Forms.FolderBrowserDialog();
            
            System.Windows.Forms.DialogResult result = fbd.ShowDialog();
                    
            // Only an OK result overwrites locationBox; nothing is saved until the start button is
            // pressed.
            if (result == System.Windows.Forms.DialogResult.OK) {
                locationBox.Text=fbd.SelectedPath;
            }
        }

        private void startButton_Click(object sender, RoutedEventArgs e)
        {
            // Joins location and name with the platform separator, so a location C:\P and name
            // x.xml give C:\P\x.xml. ProjectDir is saved from locationBox before the path is
            // checked, so an invalid name still updates the setting.
            if (projectNameBox.Text.Length != 0)
            {
                filename = locationBox.Text+System.IO.Path.DirectorySeparatorChar+projectNameBox.Text;

                DE.Properties.Settings.Default.ProjectDir = locationBox.Text;
                DE.Properties.Settings.Default.Save();
                
                try
                {
                    FileInfo fI = new FileInfo(filename);
                    this.DialogResult = true;
                }
                catch (Exception myE)
                {
                    MessageBox.Show(myE.Message);
                }
            }
            else
            {
                MessageBox.Show(DE.Properties.Resources.EnterProjectName);
            }
        }

        private void website_Click(object sender, RoutedEventArgs e)
        {
            // Opens the WebSite resource with the shell and closes the dialog with a true result,
            // while filename and loadFile keep whatever values they had.
            System.Diagnostics.Process.Start(DE.Properties.Resources.WebSite);
            this.DialogResult = true;
        }

        /// <summary>
        /// Read by the opener after the window closes. It is set by the open, save and start paths.
        /// </summary>
        public string filename
        {
            get { return privateFilename; }
            set { privateFilename = value; }
        }

        public bool loadFile
        {
            get { return internalLoadFile; }
            set { internalLoadFile = value; }
        }

        private void LogStringB(string logstring)
        {
        }

        private void LogStringWithTimestamp(string logstring)
        {
        }

        /// <summary>
        /// Starts the license manager executable from the folder of the running process's main
        /// module, then moves on to the project choices unless days is -2.
        /// </summary>
        private void button2_Click(object sender, RoutedEventArgs e)
        {
            string process = "DualEyes License Manager.exe";
            String assemblyDir = System.IO.Path.GetDirectoryName(System.Diagnostics.Process.GetCurrentProcess().MainModule.FileName);
            System.Diagnostics.Process.Start(assemblyDir + System.IO.Path.DirectorySeparatorChar + process);
            if (days!=-2)
            selectPanel(PANEL_NAMES.Project);

        }

        /// <summary>
        /// Opens a fixed web address with the shell and, like the license button, moves on to the
        /// project panel unless days is -2.
        /// </summary>
        private void button1_Click(object sender, RoutedEventArgs e)
        {
            System.Diagnostics.Process.Start("www.vendor.example/buy.html");
            if (days!=-2)
            selectPanel(PANEL_NAMES.Project);

        }

        /// <summary>
        /// Moves to the project choices whatever days holds.
        /// </summary>
        private void button3_Click(object sender, RoutedEventArgs e)
        {
            selectPanel(PANEL_NAMES.Project);
        }

        private void Canvas_Loaded(object sender, RoutedEventArgs e)
        {

        }
    }
}
