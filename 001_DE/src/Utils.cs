using System.Diagnostics;
using System.IO;

namespace DE
{
    public static class Utils
    {
        /// <summary>
        /// Opens folder\fileName in the default browser when that file exists, otherwise url.
        /// </summary>
        public static void ShowWebPage(string url, string folder, string fileName)
        {
            string localPage = Path.Combine(folder, fileName);

            if (File.Exists(localPage))
                Process.Start(localPage);
            else
                Process.Start(url);
        }
    }
}
