// Stand-in for the separate licence manager program that DaysLeft starts. The real program and its
// licence server are not available, so this one activates nothing, writes nothing and always refuses.
using System.Windows.Forms;

namespace LicenseManager
{
    static class Program
    {
        [System.STAThread]
        static void Main()
        {
            MessageBox.Show("Activation is not available: no licence server can be reached.",
                "DualEyes License Manager", MessageBoxButtons.OK, MessageBoxIcon.Warning);
        }
    }
}
