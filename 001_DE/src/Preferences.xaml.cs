using System.Windows;

namespace DE
{
    /// <summary>
    /// Interaction logic for Preferences.xaml. Picks the output directory behaviour:
    /// 0 the input files' folder, 1 the temp folder beside the input, 2 the folder in the text box.
    /// </summary>
    public partial class Preferences : Window
    {
        /// <summary>
        /// Read by the caller after ShowDialog returns true.
        /// </summary>
        public int radioButton = 0;
        public string directoryString = null;

        public Preferences()
        {
            InitializeComponent();
        }

        /// <summary>
        /// directory may be null; an unknown flag selects the input files' folder.
        /// </summary>
        public void setInitialState(string directory, int flag)
        {
            directoryString = directory;
            radioButton = flag;
            directoryBox.Text = (directory == null) ? "" : directory;

            if (flag == 1)
                tempFolderRadio.IsChecked = true;
            else if (flag == 2)
                userFolderRadio.IsChecked = true;
            else
                inputFolderRadio.IsChecked = true;
        }

        private void browseButton_Click(object sender, RoutedEventArgs e)
        {
            System.Windows.Forms.FolderBrowserDialog fbd = new System.Windows.Forms.FolderBrowserDialog();

            System.Windows.Forms.DialogResult result = fbd.ShowDialog();

            if (result == System.Windows.Forms.DialogResult.OK)
            {
                directoryBox.Text = fbd.SelectedPath;
                userFolderRadio.IsChecked = true;
            }
        }

        private void okButton_Click(object sender, RoutedEventArgs e)
        {
            if (userFolderRadio.IsChecked == true)
                radioButton = 2;
            else if (tempFolderRadio.IsChecked == true)
                radioButton = 1;
            else
                radioButton = 0;

            directoryString = directoryBox.Text;
            this.DialogResult = true;
        }

        private void cancelButton_Click(object sender, RoutedEventArgs e)
        {
            this.DialogResult = false;
        }
    }
}
