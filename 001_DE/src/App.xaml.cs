/*
 * Starts the WPF application: shows a splash image that closes itself once loading finishes, sets
 * Window1.xaml as the startup window, then runs the message loop until shutdown.
 */
using System;
using System.Windows;
using System.Runtime.CompilerServices;
using System.Windows.Threading;
using System.Runtime;
using System.Windows.Media.Effects;
using System.Windows.Controls;
using DotNetWrappers;
using System.Management;

namespace DE
{
    /// <summary>
    /// Interaction logic for App.xaml
    /// </summary>
    public class App : Application
    {
        public void InitializeComponent()
        {
            this.StartupUri = new System.Uri("Window1.xaml", System.UriKind.Relative);
        }
        
        [STAThread]
        public static void Main()
        {
            SplashScreen splashScreen = new SplashScreen("resources/dualeyes_logo_4c_800w.png");
            splashScreen.Show(true);            
            App app = new App();
            app.InitializeComponent();
            app.Run();
        }

    }
}
