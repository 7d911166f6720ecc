using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Security.Cryptography;
using System.Threading;
using CModule;
using telvetix;
using ToolKit;

namespace Launcher
{
    /// <summary>
    /// Keeps the launcher and the installation equal to what the update server offers. The server's
    /// hash list (an encrypted request) gives the MD5 of the launcher and of every installation file;
    /// files are downloaded from WebHost/TimeStudio/files/launcher/ and /installation/.
    /// Events are raised on the thread that created the controller (the window's).
    /// </summary>
    public class VersionController
    {
        public event EventHandler CloudHashNotMatching;
        public event EventHandler UpdateStart;
        public event EventHandler UpdateSuccess;
        public event EventHandler SoftwareUpToDate;
        public event EventHandler UpdateFailure;
        public event EventHandler UpdateError;
        /// <summary>
        /// One unit of a 100-unit progress bar.
        /// </summary>
        public event EventHandler UpdateProgressStep;

        /// <summary>
        /// The client of every download; the window follows its progress.
        /// </summary>
        public WebClient Client;

        public class HashList
        {
            public string launcher = "";
            public Dictionary<string, string> files = new Dictionary<string, string>();
        }

        /// <summary>
        /// Failure codes of UpdateFailure.
        /// </summary>
        public const int FailHashListUnavailable = 1, FailHashMismatch = 2, FailDownload = 3;

        private readonly CancellationTokenSource cancellation;
        private HashList remote;
        private List<string> outdated = new List<string>();

        private static TS_Launcher App => Program.appInstance;
        private string FilesUrl => App.WebHost + "/TimeStudio/files/";
        private string Installation => App.Folders.TS_Folders.TimeStudioInstallation;
        private static string LauncherPath => typeof(VersionController).Assembly.Location;

        public VersionController(ref CancellationTokenSource cancellation)
        {
            this.cancellation = cancellation;
            Client = new WebClient();
            Client.SetProxy(App.ProxyConf.Proxy);
        }

        public static string MD5Hash(string path)
        {
            using (var md5 = MD5.Create())
            using (var fs = File.OpenRead(path))
                return string.Concat(md5.ComputeHash(fs).Select(b => b.ToString("x2")));
        }

        private HashList GetHashList()
        {
            var req = new SecureReq(FilesUrl + "hashlist.php", App.ProxyConf.Proxy, null, null)
            {
                Crypt_iv = "CRYPT_IV_PLACEHOLDER",
                Crypt_key = "CRYPT_KEY_PLACEHOLDER"
            };
            req.Receive(new { cod = App.cod, sub_app = App.sub_app }.ToJson(), true);
            return req.content.FromJson<HashList>() ?? new HashList();
        }

        private void Raise(EventHandler handler, params object[] args)
        {
            handler?.Invoke(this, new UpdateEventArgs(args));
        }

        /// <summary>
        /// True when the server offers a launcher other than the running one, false when they are
        /// equal, null when the server cannot tell.
        /// </summary>
        public bool? CheckUpdateLauncher()
        {
            if (File.Exists(LauncherPath + ".old"))
                File.Delete(LauncherPath + ".old");
            try
            {
                remote = GetHashList();
            }
            catch (Exception ex)
            {
                tsglobal.WriteException("CheckUpdateLauncher", ex);
                return null;
            }
            if (string.IsNullOrEmpty(remote.launcher))
                return false;
            return !remote.launcher.Equals(MD5Hash(LauncherPath), StringComparison.OrdinalIgnoreCase);
        }

        /// <summary>
        /// Downloads the offered launcher in place of the running one and starts it with the same
        /// arguments; this process ends.
        /// </summary>
        public void UpdateLauncher()
        {
            byte[] data = Client.DownloadData(FilesUrl + "launcher/Launcher.exe");
            File.Move(LauncherPath, LauncherPath + ".old");
            File.WriteAllBytes(LauncherPath, data);

            string launchIni = App.CommonDataPath + "tmp" + Path.DirectorySeparatorChar + "launch.ini";
            if (File.Exists(launchIni))
                File.Delete(launchIni);
            tsglobal.WriteLog("[Launcher] updated, restarting");
            Process.Start(LauncherPath, string.Join(" ", Environment.GetCommandLineArgs().Skip(1)));
            Environment.Exit(ExitCodes.allGood.ToInt());
        }

        /// <summary>
        /// Compares the installation with the server's hash list: raises SoftwareUpToDate or
        /// CloudHashNotMatching (or UpdateFailure when the list cannot be had).
        /// </summary>
        public void CheckOnlineHashSecure()
        {
            try
            {
                remote = remote ?? GetHashList();
            }
            catch (Exception ex)
            {
                tsglobal.WriteException("CheckOnlineHashSecure", ex);
                Raise(UpdateFailure, FailHashListUnavailable);
                return;
            }
            outdated = remote.files
                .Where(f => !File.Exists(Installation + f.Key) || !MD5Hash(Installation + f.Key).Equals(f.Value, StringComparison.OrdinalIgnoreCase))
                .Select(f => f.Key).ToList();
            if (outdated.Count == 0)
                Raise(SoftwareUpToDate);
            else
                Raise(CloudHashNotMatching);
        }

        /// <summary>
        /// Downloads the files found missing or changed, then raises UpdateSuccess, UpdateFailure
        /// (a file cannot be downloaded or does not match its hash) or UpdateError (another exception).
        /// </summary>
        public async void UpdateAndIntegrityPart2()
        {
            Raise(UpdateStart);
            try
            {
                int done = 0;
                foreach (string file in outdated)
                {
                    if (cancellation.IsCancellationRequested)
                    {
                        OnUpdateStopped();
                        return;
                    }
                    byte[] data = await Client.DownloadDataTaskAsync(FilesUrl + "installation/" + file);
                    string target = Installation + file.Replace('/', Path.DirectorySeparatorChar);
                    Directory.CreateDirectory(Path.GetDirectoryName(target));
                    File.WriteAllBytes(target, data);
                    if (!MD5Hash(target).Equals(remote.files[file], StringComparison.OrdinalIgnoreCase))
                    {
                        Raise(UpdateFailure, FailHashMismatch);
                        return;
                    }
                    int steps = (++done * 100 / outdated.Count) - ((done - 1) * 100 / outdated.Count);
                    for (int i = 0; i < steps; i++)
                        Raise(UpdateProgressStep);
                }
                outdated.Clear();
                Raise(UpdateSuccess);
            }
            catch (WebException ex)
            {
                tsglobal.WriteException("UpdateAndIntegrityPart2", ex);
                Raise(UpdateFailure, FailDownload);
            }
            catch (Exception ex)
            {
                Raise(UpdateError, ex);
            }
        }

        public void OnUpdateStopped()
        {
            Client.CancelAsync();
        }

        /// <summary>
        /// True when the installed ZK SDK library is the one the server lists (or none is listed).
        /// </summary>
        public bool check_zk_dll_version()
        {
            string zk = remote?.files.Keys.FirstOrDefault(f => Path.GetFileName(f).Equals("zkemkeeper.dll", StringComparison.OrdinalIgnoreCase));
            return zk == null || (File.Exists(Installation + zk) && MD5Hash(Installation + zk).Equals(remote.files[zk], StringComparison.OrdinalIgnoreCase));
        }
    }
}
