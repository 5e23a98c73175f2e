using System.Windows.Forms;

namespace DE
{
    /// <summary>
    /// Shows the release notes of a newer build, loaded from url, with a Close button.
    /// </summary>
    public class ReleaseNotesForm : Form
    {
        private WebBrowser browser;
        private Button closeButton;

        public ReleaseNotesForm(string url)
        {
            Text = DE.Properties.Resources.DualEyes + " Release Notes";
            Width = 640;
            Height = 480;
            StartPosition = FormStartPosition.CenterScreen;

            browser = new WebBrowser();
            browser.Dock = DockStyle.Fill;

            closeButton = new Button();
            closeButton.Text = "Close";
            closeButton.Dock = DockStyle.Bottom;
            closeButton.DialogResult = DialogResult.Cancel;
            CancelButton = closeButton;

            // The browser is added first so the docked button keeps its strip at the bottom.
            Controls.Add(browser);
            Controls.Add(closeButton);

            browser.Navigate(url);
        }
    }
}
