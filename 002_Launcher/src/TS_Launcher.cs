/*
 * TS_Launcher holds the launcher's application state. The constructor leaves Status uninitialized,
 * and InitLauncher must run before Folders, WebHost, URL_Test or ProxyConf are read. InitLauncher
 * moves Status to initializing and then running. Along the way it derives and creates the folders
 * from tsglobal, loads the translations for the culture kept in the user's roaming settings, and
 * starts a logger that writes to a daily file. It then loads the proxy from the ini, shares it
 * through tsglobal.tsProxy, and reads the update server addresses. SetProxy writes ProxyConf back
 * to the same ini.
 */
using System;
using System.Globalization;
using System.IO;
using CModule;
using Launcher.Properties;
using telvetix;
using ToolKit;

namespace Launcher
{
    /// <summary>
    /// The launcher as an application of the product: its arguments, folders, settings, log and proxy.
    /// </summary>
    public class TS_Launcher : appbase, ITS_Application
    {
        /// <summary>
        /// Set when the window closes: the running checks stop.
        /// </summary>
        public static bool Shutdown = false;

        /// <summary>
        /// Tools and TimeStudioInstallation end with the directory separator, so callers append
        /// file names directly, as VersionController does with Installation + file.
        /// </summary>
        public class FolderSet
        {
            public string App;
            public string UserLocal;
            public string Tools;
            public string TimeStudioInstallation;
        }

        public class LauncherFolders
        {
            public FolderSet TS_Folders;
        }

        public LauncherFolders Folders;
        public string CommonDataPath;
        public string URL_Test;
        public string WebHost;
        public bool system_online = false;

        public string PresentDateAndTime => DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss");

        public int shortcut_smartsync_clearafter => 0;
        public bool shortcut_smartsync_logger => false;
        public bool shortcut_PersonalInfo_use => false;
        /// <summary>
        /// The machine name and user name joined by a dot, for example "WS1" and "user1" give
        /// "WS1.user1".
        /// </summary>
        public string PCTOKEN => Environment.MachineName + "." + Environment.UserName;

        public TS_Launcher() : base("001", "launcher")
        {
            beat = HeartBeat.GetInstance;
            Status = EApplicationStatus.uninitialized;
        }

        /// <summary>
        /// Reads the arguments and settings, prepares the folders, the translations, the log and the proxy.
        /// </summary>
        public void InitLauncher()
        {
            Status = EApplicationStatus.initializing;
            Debug = GetArg("debug", true).ToBool();
            Debug_Verbose = GetArg("verbose", true).ToBool();

            CommonDataPath = tsglobal.Folder.App;
            Folders = new LauncherFolders
            {
                TS_Folders = new FolderSet
                {
                    App = tsglobal.Folder.App,
                    UserLocal = tsglobal.Folder.UserLocal,
                    Tools = tsglobal.Folder.UserLocal + "Tools" + Path.DirectorySeparatorChar,
                    TimeStudioInstallation = tsglobal.Folder.UserLocal + "bin" + Path.DirectorySeparatorChar
                }
            };
            // The tmp folder is where VersionController.UpdateLauncher later looks for launch.ini,
            // and the installation folder must exist before files are downloaded into it.
            Directory.CreateDirectory(CommonDataPath + "tmp");
            Directory.CreateDirectory(Folders.TS_Folders.TimeStudioInstallation);
            Directory.CreateDirectory(tsglobal.Folder.UserLocalLog);

            string culture = IniCommands.Read("main", "Culture", CultureInfo.CurrentCulture.Name, IniCommands.UserRoamingSettingsPath).ToString();
            AppMultilanguage.init(culture);

            // The date is taken once here, so a launcher still running after midnight keeps
            // writing to the file of the day it started.
            string logFile = tsglobal.Folder.UserLocalLog + "launcher_log_" + DateTime.Now.ToString("yyyyMMdd") + ".txt";
            tsglobal.logger = new LogWriter();
            tsglobal.logger.Start(message =>
            {
                // Only an IOException, such as a locked file, is swallowed, and that message is
                // lost. No line break is added, so each message must bring its own.
                try { File.AppendAllText(logFile, PresentDateAndTime + ": " + message); }
                catch (IOException) { }
            });

            ProxyConf = ts_proxy.from_ini(IniCommands.iniPath);
            tsglobal.tsProxy = ProxyConf;
            URL_Test = IniCommands.Read("launcher", "URL_Test", "https://service.example/services/testproxy.php", IniCommands.iniPath).ToString();
            WebHost = IniCommands.Read("launcher", "WebHost", "https://service.example", IniCommands.iniPath).ToString().TrimEnd('/');

            Icon = Resources.icona_ts;
            // Running is set only if every step above succeeded; an exception leaves Status at
            // initializing.
            Status = EApplicationStatus.running;
        }

        /// <summary>
        /// Saves the proxy chosen in the proxy dialog.
        /// </summary>
        public void SetProxy()
        {
            ProxyConf.set_ini(IniCommands.iniPath);
        }
    }
}
