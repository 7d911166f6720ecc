using System;
using System.IO;
using telvetix;

namespace CModule
{
    /// <summary>
    /// Process-wide state shared by the product's programs: the running application, folders, proxy,
    /// log writer and the translation shortcuts. Marked as a VB standard module so that the VB library
    /// reaches its members unqualified, as its files do.
    /// </summary>
    [Microsoft.VisualBasic.CompilerServices.StandardModule]
    public static partial class tsglobal
    {
        /// <summary>
        /// The running application (the launcher or the main program).
        /// </summary>
        public static ITS_Application Iapp;

        public static bool system_online = false;

        public static ts_proxy tsProxy = new ts_proxy();

        /// <summary>
        /// Writer of the application log; null until the application starts it.
        /// </summary>
        public static LogWriter logger;

        /// <summary>
        /// Folders of the product, each ending with a separator.
        /// </summary>
        public static class Folder
        {
            private static readonly string S = Path.DirectorySeparatorChar.ToString();
            private const string Product = "iAccess";
            private const string Program = "TimeStudio";

            private static string Under(Environment.SpecialFolder root, params string[] parts)
            {
                return Path.Combine(Environment.GetFolderPath(root), Path.Combine(parts)) + S;
            }

            /// <summary>Machine-wide data: settings.ini, licence files, users.json.</summary>
            public static string App = Under(Environment.SpecialFolder.CommonApplicationData, Product, Program);
            /// <summary>Roaming data of the OS user: mysettings.ini.</summary>
            public static string User = Under(Environment.SpecialFolder.ApplicationData, Product, Program);
            /// <summary>Local data of the OS user: the installation, tools and logs.</summary>
            public static string UserLocal = Under(Environment.SpecialFolder.LocalApplicationData, Product, Program);
            public static string UserLocalLog = UserLocal + "Logs" + S;
            public static string Tmp = App + "tmp" + S;
            public static string UserDocs = Under(Environment.SpecialFolder.MyDocuments, Product, Program);
            public static string UserProfile = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile) + S;
            public static string ProgramFiles = Environment.GetFolderPath(Environment.SpecialFolder.ProgramFiles) + S;
            public static string SE_Templates = App + "SE_Templates" + S;
        }

        /// <summary>
        /// Translation of <paramref name="key"/> in <paramref name="section"/>.
        /// </summary>
        public static string GLS(string section, string key)
        {
            return AppMultilanguage.GetLocalizedString(section, key);
        }

        /// <summary>
        /// Translation with its {placeholders} filled in order from <paramref name="args"/>.
        /// </summary>
        public static string GPS(string section, string key, params object[] args)
        {
            return AppMultilanguage.GetLocalizedAndParametrizedString(section, key, args);
        }

        /// <summary>
        /// Translation from the generic section.
        /// </summary>
        public static string GFG(string key)
        {
            return AppMultilanguage.GetFromGeneric(key);
        }

        /// <summary>
        /// Queues a line for the application log; with <paramref name="console"/> it is also written
        /// on the console. Before the log is started the line only goes to the console.
        /// </summary>
        public static void WriteLog(string text, bool console = false)
        {
            if (console || logger == null)
                Console.WriteLine(text);
            logger?.WriteLine(text);
        }

        public static void WriteException(string where, Exception ex)
        {
            WriteLog($"[Ex] {where}: {ex?.GetType().Name}: {ex?.Message}{ToolKit.common.NL}{ex?.StackTrace}");
        }
    }
}
