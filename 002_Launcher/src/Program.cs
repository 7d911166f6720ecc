using System;
using System.Net;
using System.Windows.Forms;

namespace Launcher
{
    internal static class Program
    {
        /// <summary>
        /// TS main object instance
        /// </summary>
        public static TS_Launcher appInstance = null;

        /// <summary>
        /// the launcher language section
        /// </summary>
        public static string LauncherLanguageSection = "Launcher";

        /// <summary>
        /// The main entry point for the application.
        /// </summary>
        [STAThread]
        static void Main()
        {
            // These must run before any window is created. SetCompatibleTextRenderingDefault
            // throws once a window exists.
            Application.EnableVisualStyles();
            Application.SetCompatibleTextRenderingDefault( false );
            
            //fa utilizzare il nuovo Transport Layer Security (https), 
            //si veda https://learn.microsoft.com/it-it/dotnet/framework/network-programming/tls 
            //e https://support.microsoft.com/en-us/help/3174682/support-for-45-or-later-for-the-servicepointmanager-securityprotocol
            ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;

            // Created before any form runs, because FProxy_Load reads Program.appInstance.Icon.
            appInstance = new TS_Launcher();
            CModule.tsglobal.Iapp = appInstance;
            SingleInstance.SingleApplication.Run(new FMain());
        } //Main
    }
}
