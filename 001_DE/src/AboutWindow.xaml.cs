/*
 * Fills the About dialog's texts from resource strings once the XAML is loaded, and closes the
 * dialog on OK.
 */
using System.Windows;

namespace DE
{
    /// <summary>
    /// Interaction logic for AboutWindow.xaml
    /// </summary>
    public partial class AboutWindow : Window
    {
        public AboutWindow()
        {
            // Must run first: the text blocks set below are created here and are null before it.
            InitializeComponent();

            Title = "About " + DE.Properties.Resources.DualEyes;
            productText.Text = DE.Properties.Resources.DualEyes;
            // The version resource carries a *build* placeholder, which is replaced by the Build
            // resource string.
            versionText.Text = DE.Properties.Resources.VersionString.Replace("*build*", DE.Properties.Resources.Build);
            companyText.Text = DE.Properties.Resources.Company;
            webSiteText.Text = DE.Properties.Resources.WebSite;
        }

        private void okButton_Click(object sender, RoutedEventArgs e)
        {
            this.Close();
        }
    }
}
