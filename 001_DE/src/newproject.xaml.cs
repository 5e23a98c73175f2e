using System;
using System.Windows;
using System.Windows.Controls;
using System.IO;

namespace DE
{
    /// <summary>
    /// Interaction logic for NewProject.xaml
    /// </summary>

    public partial class NewProject : Window
    {

        #region Class-level Declarations

		private string filebase = "";
		public string filename 
		{
			get { return filebase; }
			set { filebase = value; }
		}

        #endregion

        #region Constructor
        public NewProject()
        {
            InitializeComponent();
            //---set default path to user's document folder
            locationBox.Text = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
           //---set default project name to the prefix followed by the first number not yet used in the document folder
			int i = 0;
            string fn;
        	// Probes Documents for prefix plus 1, 2, 3... plus the project extension, and stops at
        	// the first name with no file. If the first two files exist, the suggestion ends in 3.
        	// A folder picked later is not probed.
        	do 
        	{
	        	i += 1;
	        	fn = Environment.GetFolderPath(Environment.SpecialFolder.Personal) + Path.DirectorySeparatorChar + Properties.Resources.DEPrefix + i.ToString() + Properties.Resources.ProjectExtension;  
        	} while (File.Exists(fn));
        	projectNameBox.Text = Properties.Resources.DEPrefix + i.ToString();
		}

		#endregion

		#region Event Handling
		//---pick-up an existing folder
		private void browseButton_Click(System.Object sender, System.Windows.RoutedEventArgs e)
		{
			System.Windows.Forms.FolderBrowserDialog fileBrowser = new System.Windows.Forms.FolderBrowserDialog();
			System.Windows.Forms.DialogResult result = fileBrowser.ShowDialog();
			// Cancel keeps the previous location.
			if (result == System.Windows.Forms.DialogResult.OK) {
				locationBox.Text = fileBrowser.SelectedPath;
			}

		}

		private void startButton_Click(System.Object sender, System.Windows.RoutedEventArgs e)
		{
			//---if the project name is provided
            if (projectNameBox.Text.Length != 0) 
            {
				if (locationBox.Text.Length !=0 ) 
				{
                    filename = locationBox.Text + Path.DirectorySeparatorChar + projectNameBox.Text;
				}
				else 
				{
                    //---if no path is given, use the user's "Document" folder
                    string newFolder = Environment.GetFolderPath(Environment.SpecialFolder.Personal);
                    filename =  newFolder + Path.DirectorySeparatorChar + projectNameBox.Text;
				}
				//---check that the path is valid
				try 
				{
					// The FileInfo is discarded. Its constructor throws on malformed or overlong
					// paths, so reaching the next line means the path parsed. It does not check
					// existence.
					FileInfo fInfo = new FileInfo(filename);
					// Setting this closes the modal dialog; a failure above leaves it open.
					DialogResult = true;	// set return to true
				}
				catch (Exception ex)
				{
					MessageBox.Show(ex.Message);
				}
			} 
			else 
			{   //---project name is missing, display reminder...
				MessageBox.Show(Properties.Resources.EnterProjectName);
			}
		 }



  		#endregion
    }
}
