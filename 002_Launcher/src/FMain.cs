/*
 * A borderless launcher window that checks for updates or runs an uninstall, then starts the main
 * executable and exits. Load sets up texts and hidden buttons, and Shown runs validateAndUpdate: a
 * single-instance check through a PID stored in launch.ini, an online test, a minimum display
 * time, and then either the update path or the uninstall path. On the update path the
 * VersionController events set the label and progress bar and end in StartTs, which fetches
 * missing tools and launches the main program. Cancellation, launchIniPath and versionController
 * are shared between these steps, and closing the form always ends the whole process.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Net;
using System.Runtime.InteropServices;
using System.Text;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;

using CModule;
using Launcher.Properties;
using Newtonsoft.Json;
using ToolKit;
using static CModule.tsglobal;
using static ToolKit.common;
using static ToolKit.extensions;

namespace Launcher
{
    /// <summary> FMain stand for Form Main </summary>
    public partial class FMain : Form
    {
        #region Native API functions

        /// <summary>
        /// Win32 call used only at closing to fade the borderless window out before the process
        /// exits.
        /// </summary>
        [DllImport("user32.dll")]
        private static extern bool AnimateWindow(IntPtr hwnd, int dwTime, int dwFlags);
        /// <summary>
        /// Combined with AW_BLEND, these flags make AnimateWindow hide the window with a fade.
        /// </summary>
        private const int AW_HIDE = 0x00010000;
        private const int AW_BLEND = 0x00080000;

        #endregion Native API functions

        /// <summary>
        /// One entry of the users.json list that LogCurrentNewAccess keeps of the Windows accounts
        /// that started the launcher.
        /// </summary>
        public struct UserInWindows
        {
            public string username;
            public string domainName;
            /// <summary>
            /// Profile folder of the account, used as the key when checking whether the account is
            /// already listed.
            /// </summary>
            public string folder;
        }

        /// <summary>
        /// Created in validateAndUpdate only after the online test passes, so EventSetter and
        /// UpdateTS must not run before it exists.
        /// </summary>
        private VersionController versionController;
        public FMain()
        {
            InitializeComponent();
        }

        private void FMain_Load(object sender, EventArgs e)
        {
            CModule.tsglobal.Iapp = Program.appInstance;

            Program.appInstance.InitLauncher();

            // Outside an uninstall run, the launcher stops when the main program is already
            // running in this session; Application.Exit does not return early, so the rest of this
            // handler still runs.
            if (CheckForTimeStudioOnUser() && !Program.appInstance.GetArg("uninstall", true).ToBool())
                Application.Exit();

            flp_buttons.AutoScroll = false; // IMPORTANTE, altrimenti cambiano le dimensioni del flp.

            if (Program.appInstance.Debug_Verbose)
                CModule.tsglobal.WriteLog("[Launcher] Resource Manager loaded");

            // The uninstall argument decides the first message and also the path validateAndUpdate
            // takes later.
            if (Program.appInstance.GetArg("uninstall", true).ToBool())
            {
                lLog.Text = tsglobal.GLS(Program.LauncherLanguageSection, "Llog_uninstall");
                this.Text = lLog.Text;
            }
            else
            {
                lLog.Text = tsglobal.GLS(Program.LauncherLanguageSection, "Llog_startUpdateCheck");
            }

            this.Icon = Resources.icona_ts;
            // All action buttons start hidden; SystemOffline, Event_UpdateFailed and the proxy
            // dialog show them only when the user has a choice to make.
            pbStart.Visible = false;
            startApp.Visible = false;
            dlUpdate.Visible = false;
            btn_proxy.Visible = false;

            startApp.Text = tsglobal.GLS(Program.LauncherLanguageSection, "startApp");
            dlUpdate.Text = tsglobal.GLS(Program.LauncherLanguageSection, "dlUpdate");
            btn_proxy.Text = tsglobal.GLS(Program.LauncherLanguageSection, "btn_proxy");
            this.Text = tsglobal.GLS(Program.LauncherLanguageSection, "FMAIN_title");
            // The bar works as a percentage, which the download handlers rely on when they compute
            // increments against 100.
            pbStart.Maximum = 100;
            pbStart.Minimum = 0;
            pbStart.Value = 0;
            pbStart.Enabled = true;
            pbStart.BringToFront();
            lLog.BringToFront();
        }

        /// <summary>
        /// Wires the controller's results to this form; it must be called once for each new
        /// VersionController, after its construction and before UpdateTS starts it.
        /// </summary>
        public void EventSetter()
        {
            #region Events

            versionController.CloudHashNotMatching += Event_CloudNotMatching;
            versionController.UpdateStart += Event_UpdateStarted;
            versionController.UpdateSuccess += Event_UpdateSuccess;
            versionController.SoftwareUpToDate += Event_SoftwareUpToDate;
            versionController.UpdateFailure += Event_UpdateFailed;
            versionController.UpdateError += Event_UpdateError;
            versionController.UpdateProgressStep += Event_UpdateProgressStep;
            // Download events come from the controller's web client directly, so the bar follows
            // the byte progress and not only the controller's own steps.
            versionController.Client.DownloadProgressChanged += Event_DownloadProgress;
            versionController.Client.DownloadDataCompleted += Event_DownloadCompleted;
            #endregion Events
        }

        /// <summary>
        /// Any close, including the one StartTs makes after launching the main program, ends the
        /// process here with the allGood code.
        /// </summary>
        private void FMain_FormClosing(object sender, FormClosingEventArgs e)
        {
            /*Se il form viene chiuso il launcher smette di funzionare.*/
            TS_Launcher.Shutdown = true;

            // Cancellation is null when the form closes before validateAndUpdate has started.
            if (Cancellation != null)
            {
                if (Cancellation.Token.CanBeCanceled)
                    Cancellation.Cancel();
            }

            // Removing launch.ini frees the single-instance lock, so the next launcher run does
            // not find a stale PID.
            if (File.Exists(launchIniPath))
                File.Delete(launchIniPath);

            _ = AnimateWindow(this.Handle, 750, AW_BLEND | AW_HIDE);
            Environment.Exit(ExitCodes.allGood.ToInt());
        }

        /// <summary>
        /// Reached when the online check finds a difference: it first waits until the main program
        /// of this session has exited, then runs the second part of the update.
        /// </summary>
        public async void Event_CloudNotMatching(object sender, EventArgs _e)
        {
            await CheckAndWaitForTimeStudioOnUser();
            lLog.Text = tsglobal.GLS(Program.LauncherLanguageSection, "Llog_updatePresent");
            pbStart.BringToFront();
            pbStart.Visible = true;

            versionController.UpdateAndIntegrityPart2();
        }

        public async void Event_UpdateSuccess(object sender, EventArgs e)
        {
            pbStart.Visible = false;
            lLog.Text = tsglobal.GLS(Program.LauncherLanguageSection, "llog_UpdateCompleted");
            await Task.Delay(250);
            StartTs();
        }

        /// <summary>
        /// The first argument carried by the event is the exception; it is logged and shown, and
        /// the buttons stay as they are.
        /// </summary>
        public void Event_UpdateError(object sender, EventArgs e)
        {
            {
                Exception err = (Exception)((UpdateEventArgs)e).args[0];
                tsglobal.WriteException("LauncherUpdate", err);
                MessageBox.Show(err.Message, "Aggiornamento fallito", MessageBoxButtons.OK, MessageBoxIcon.Error);
            }
        }

        /// <summary>
        /// Logs the numeric fail code, then offers the start button so the user can still run the
        /// installed version.
        /// </summary>
        public void Event_UpdateFailed(object sender, EventArgs e)
        {
            {
                var err = (UpdateEventArgs)e;
                tsglobal.WriteLog($"Aggiornmento TimeStudio fallito, fail code {err.args[0].ToInt()}");
                lLog.Text = tsglobal.GLS(Program.LauncherLanguageSection, "Llog_UpdateFailed");
                startApp.Visible = true;
                pbStart.Visible = false;
            }
        }

        /// <summary>
        /// With nothing to update, the launcher waits briefly so the message can be read and then
        /// starts the main program.
        /// </summary>
        public async void Event_SoftwareUpToDate(object sender, EventArgs e)
        {
            pbStart.Visible = false;
            pbStart.SendToBack();
            lLog.Text = tsglobal.GLS(Program.LauncherLanguageSection, "llog_SoftwareUpToDate");
            await Task.Delay(250);
            StartTs();
        }

        public void Event_UpdateStarted(object sender, EventArgs e)
        {
            lLog.Text = tsglobal.GLS(Program.LauncherLanguageSection, "Llog_updateDownloadStarted");
            pbStart.BringToFront();
            pbStart.Visible = true;
            pbStart.Enabled = true;
        }

        /// <summary>
        /// Each controller step moves the bar by one; with Maximum 100, a hundred steps fill it.
        /// </summary>
        public void Event_UpdateProgressStep(object sender, EventArgs e)
        {
            pbStart.Increment(1);
        }

        public void Event_DownloadProgress(object sender, DownloadProgressChangedEventArgs e)
        {
            // Sets the bar to the reported percentage through a relative step: at Value 30 and a
            // report of 45 the increment is 15, ending on 45.
            pbStart.Increment(e.ProgressPercentage - pbStart.Value);
        }

        public void Event_DownloadCompleted(object sender, AsyncCompletedEventArgs e)
        {
            // Fills the bar to 100 whatever value it had, for example 100 - 82 = 18 more.
            pbStart.Increment(100 - pbStart.Value);
        }

        /// <summary>
        /// Hides the bar, tells the controller the update stopped, halves the width of the update
        /// button and shows both update and start buttons.
        /// </summary>
        [Obsolete]
        public void Event_Interrompi(object sender, EventArgs e)
        {
            pbStart.Visible = false;
            versionController.OnUpdateStopped();
            dlUpdate.Width /= 2;
            dlUpdate.Visible = true;
            startApp.Visible = true;
        }

        #region Remove Window's Framework

        /// <summary>
        /// Drag state of the borderless window, set by the mouse handlers wired to the form and to
        /// the controls laid on it.
        /// </summary>
        private bool drag;

        /// <summary>
        /// Horizontal offset of the cursor from the window's left edge, taken at mouse-down.
        /// </summary>
        private int mousex;

        private int mousey;
        /// <summary>
        /// Recreated at each validateAndUpdate and handed to VersionController; the closing handler
        /// cancels it.
        /// </summary>
        private CancellationTokenSource Cancellation;
        /// <summary>
        /// Built in validateAndUpdate from the common data path; it holds the PID read by
        /// CheckOtherLauncherExcution.
        /// </summary>
        private string launchIniPath;
        /// <summary>The Windows session the launcher runs in, where the main program of its user runs too.</summary>
        private readonly int OwnSessionId = Process.GetCurrentProcess().SessionId;

        private void FrmMouseUp(object sender, MouseEventArgs e)
        {
            drag = false;
        }

        /// <summary>
        /// Saving the cursor offset lets the move keep the same grab point: window at Left 100 and
        /// cursor at X 130 give an offset of 30.
        /// </summary>
        private void FrmMouseDown(object sender, MouseEventArgs e)
        {
            drag = true;
            mousex = Cursor.Position.X - this.Left;
            mousey = Cursor.Position.Y - this.Top;
        }

        /// <summary>
        /// Continuing the example, a cursor at X 200 puts the window at Left 170, keeping the
        /// 30-pixel offset.
        /// </summary>
        private void FrmMouseMove(object sender, MouseEventArgs e)
        {
            if (drag)
            {
                this.Top = Cursor.Position.Y - mousey;
                this.Left = Cursor.Position.X - mousex;
            }
        }

        #endregion Remove Window's Framework

        /// <summary>
        /// Starting the work on Shown rather than Load lets the window appear before the checks and
        /// the waits run.
        /// </summary>
        private void FMain_Shown(object sender, EventArgs e)
        {
            validateAndUpdate();
        }


        /// <summary>
        /// Also called again by the update button after a proxy change, so each run builds a new
        /// token source and controller and wires the events again.
        /// </summary>
        private async void validateAndUpdate()
        {
            var sw = new Stopwatch(); // Needed to guarany all launcher's stage to be seen
            sw.Start();

            Cancellation = new CancellationTokenSource();

            launchIniPath = Program.appInstance.CommonDataPath + "tmp\\launch.ini";

            // A live PID of another launcher in launch.ini means this run should not continue.
            if (!CheckOtherLauncherExcution())
            {
                this.Close();
            }

            try
            {
                // Writing this process's PID claims the launcher for later runs; a write failure
                // is ignored and the check goes on.
                if (Program.appInstance.Folders != null)
                    CModule.IniCommands.Write("Info", "PID", Process.GetCurrentProcess().Id.ToString(), launchIniPath);
            }
            catch (Exception) { }

            // Stops here if the form is already closing, so nothing is started after the shutdown
            // flag is set.
            if (TS_Launcher.Shutdown || Cancellation.Token.IsCancellationRequested)
                return;

            // The online result is stored both on the app instance and in the global, and StartTs
            // later reads it to decide on tool downloads and the -online argument.
            Program.appInstance.system_online = Program.appInstance.ProxyConf.test_http(Program.appInstance.URL_Test);
            tsglobal.system_online = Program.appInstance.system_online;

            // When offline the launcher only shows the start and proxy buttons and waits for the
            // user.
            if (!Program.appInstance.system_online)
            {
                SystemOffline();
                return;
            }

            versionController = new VersionController(ref Cancellation);

            // Keeps each stage on screen for at least 1500 ms from the start: if 400 ms have gone
            // by, the wait is 1100 ms; past 1500 there is no wait.
            int remaining_delay = 1500 - (int)sw.ElapsedMilliseconds;
            if (remaining_delay > 0)
            {
                if (Program.appInstance.Debug_Verbose)
                    tsglobal.WriteLog($"[{Program.appInstance.PresentDateAndTime}] left daley = {remaining_delay}, waiting...");
                await Task.Delay(remaining_delay);
                if (Program.appInstance.Debug_Verbose)
                    tsglobal.WriteLog("[" + Program.appInstance.PresentDateAndTime + "] wait completed");
            }

            EventSetter();

            #region Logging
            if (!Program.appInstance.GetArg("uninstall", true).ToBool())
                LogCurrentNewAccess();
            #endregion

            if (!Program.appInstance.GetArg("uninstall", true).ToBool())
            {
                // The disk check can exit the process, so UpdateTS is reached only after it
                // passes.
                CheckDiskSpace();
                if (TS_Launcher.Shutdown)
                    return;
                UpdateTS();
            }
            else
            {
                // Uninstall waits first until every instance of the main program has exited.
                await CheckForTimeStudioUninstall();
                if (TS_Launcher.Shutdown)
                    return;
                Uninstall();
            }
        }

        /// <summary>
        /// Polls every 500 ms while any process of the main program exists, in any session, setting
        /// the shutdown key in the shared ini file; afterwards the key is set back to 0.
        /// </summary>
        private async Task CheckForTimeStudioUninstall()
        {
            string dirIniPath = Path.GetDirectoryName(IniCommands.iniPath);

            while (Process.GetProcessesByName("TimeStudio_main").Length > 0)
            {
                // The ini is written only when its folder exists, so a removed install does not
                // get a new folder created by the write.
                if (Directory.Exists(dirIniPath))
                    IniCommands.Write("launcher", "shutdown", "1", IniCommands.iniPath);

                lLog.Text = tsglobal.GLS(Program.LauncherLanguageSection, "Llog_TimeStudioRunning");
                if (TS_Launcher.Shutdown)
                    return;
                await Task.Delay(500);
            }

            if (Directory.Exists(dirIniPath))
                IniCommands.Write("launcher", "shutdown", "0", IniCommands.iniPath);

            lLog.Text = tsglobal.GLS(Program.LauncherLanguageSection, "Llog_uninstall");
        }

        /// <summary>
        /// Waits, polling every 500 ms, until the main program of this launcher's own session has
        /// exited; the loop ends when the tracked process has exited or none is tracked, or when
        /// the launcher is shutting down.
        /// </summary>
        private async Task CheckAndWaitForTimeStudioOnUser()
        {
            var mainProcess = Process.GetProcessesByName("TimeStudio_main");
            // No process with that name at all means there is nothing to wait for.
            if (mainProcess != null && mainProcess.Length == 0)
                return;

            Process tuoProcesso = mainProcess?
                .AsEnumerable()
                .Where(p => p.SessionId == OwnSessionId)?
                .First();
            while (tuoProcesso?.HasExited == false)
            {
                lLog.Text = tsglobal.GLS(Program.LauncherLanguageSection, "Llog_TimeStudioRunning");
                if (TS_Launcher.Shutdown)
                    return;
                await Task.Delay(500);

                // A fresh list is read on each round; when it is empty the previous process object
                // stays tracked and its HasExited ends the loop.
                mainProcess = Process.GetProcessesByName("TimeStudio_main");

                if (mainProcess != null && mainProcess.Length != 0)
                    tuoProcesso = mainProcess?
                    .AsEnumerable()
                    .Where(p => p.SessionId == OwnSessionId)?
                    .First();
            }
            lLog.Text = tsglobal.GLS(Program.LauncherLanguageSection, "Llog_startUpdateCheck");
        }

        /// <summary>
        /// True only when a live main-program process belongs to the same Windows session;
        /// processes of other users' sessions are ignored.
        /// </summary>
        private bool CheckForTimeStudioOnUser()
        {
            var mainProcess = Process.GetProcessesByName("TimeStudio_main");
            if (mainProcess != null && mainProcess.Length == 0)
                return false;

            return mainProcess.AsEnumerable()
                .Any(p => p.SessionId == OwnSessionId && !p.HasExited);
        }

        /// <summary>
        /// Checks the free space on the drive holding the per-user local folder and, below the
        /// threshold, warns and exits with the disk-space code.
        /// </summary>
        private void CheckDiskSpace()
        {
            var installationfolder = new DirectoryInfo(Program.appInstance.Folders.TS_Folders.UserLocal);
            var drive = new DriveInfo(installationfolder.Root.Name);
            if (drive.GetTotalFreeSpace() < 1024 * 250) // 250 MB
            {
                MessageBox.Show(tsglobal.GPS(Program.LauncherLanguageSection, "msgbx_diskspace", installationfolder.Root.Name),
                    tsglobal.GLS(Program.LauncherLanguageSection, "msgbx_diskspace_title"),
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
                Environment.Exit(((int)ExitCodes.DiskSpaceInsufficient));
            }
        }

        /// <summary>
        /// Starts the update chain: when the check says true the launcher updates itself, when
        /// false the online hash check runs, and when null neither starts; the outcomes come back
        /// through the events wired in EventSetter.
        /// </summary>
        public void UpdateTS()
        {
            try
            {
                bool? needUpdate;
                needUpdate = versionController.CheckUpdateLauncher();
                if (needUpdate != null)
                {
                    if ((bool)needUpdate)
                        versionController.UpdateLauncher();
                    else
                        versionController.CheckOnlineHashSecure();
                }
            }
            catch (Exception err)
            {
                // Any exception during these checks is logged, shown and ends the process with the
                // unexpected-error code.
                tsglobal.WriteException("UpdateTS", err);
                MessageBox.Show(err.Message, "", MessageBoxButtons.OK, MessageBoxIcon.Error);
                Environment.Exit(ExitCodes.UnexpectedError.ToInt());
            }
        }

        /// <summary>
        /// Stores the uninstaller's result code as text in a temp file and exits with allGood, so
        /// the result is read from that file and not from the exit code.
        /// </summary>
        public void Uninstall()
        {
            try
            {
                string tempFilePath = Path.GetTempPath() + "TsLauncherUninstallEC.txt";
                File.Create(tempFilePath).Close();
                System.IO.File.WriteAllText(tempFilePath, Uninstaller.Uninstall().ToInt().ToString());
                Environment.Exit(ExitCodes.allGood.ToInt());
            }
            catch (Exception err)
            {
                tsglobal.WriteException("Launcher Uninstall", err);
                Environment.Exit(ExitCodes.UnexpectedError.ToInt());
            }
        }

        /// <summary>
        /// Adds the current Windows account to users.json in the application folder once; an
        /// account whose profile folder is already listed leaves the file untouched.
        /// </summary>
        public void LogCurrentNewAccess()
        {
            // questo codice server per registrare tutti gli utenti che avviano TimeStudio.
            string myUserFolder = System.Environment.GetFolderPath(Environment.SpecialFolder.UserProfile);

            string jsonPath = Program.appInstance.Folders.TS_Folders.App + "users.json";
            List<UserInWindows> usersInWindows = null;
            if (File.Exists(jsonPath))
            {
                usersInWindows = (File.ReadAllText(jsonPath)).FromJson<List<UserInWindows>>();

                // An empty or unreadable JSON list is treated as an empty list so the current
                // account can still be added.
                if (usersInWindows == null)
                    usersInWindows = new List<UserInWindows>();

                foreach (UserInWindows user in usersInWindows)
                {
                    if (user.folder == myUserFolder)
                        return; // ovviamente non scrivo nuovamente il valore dell'utente attuale.
                }
            }
            else
            {
                usersInWindows = new List<UserInWindows>();
            }

            UserInWindows tutente = new UserInWindows
            {
                folder = myUserFolder,
                domainName = Environment.UserDomainName,
                username = Environment.UserName
            };

            usersInWindows.Add(tutente);

            var json = usersInWindows.ToJson();

            // The list is written as UTF-8 over the start of the file, opened or created as
            // needed.
            FileStream fs = File.Open(jsonPath, FileMode.OpenOrCreate);
            Byte[] info = new UTF8Encoding(true).GetBytes(json);

            fs.Write(info, 0, info.Length);
            fs.Close();
        }

        public void TransferApplicationData()
        {
        }

        /// <summary>
        /// Offline state: the update button stays hidden until a proxy has been set through
        /// btn_proxy_Click.
        /// </summary>
        public void SystemOffline()
        {
            pbStart.Visible = false;
            lLog.Text = tsglobal.GLS(Program.LauncherLanguageSection, "Llog_ConnectionImpossible");
            startApp.Visible = true;
            btn_proxy.Visible = true;
            dlUpdate.Visible = false;
        }

        /// <summary>
        /// Returns true when this launcher may go on: launch.ini missing, no PID in it (read as
        /// -1), the PID is this process's own, or no running process has that PID; for example a
        /// stored PID 4120 of a process still alive gives false.
        /// </summary>
        public bool CheckOtherLauncherExcution()
        {
            if (Program.appInstance.Debug_Verbose)
                tsglobal.WriteLog("/********** Single Instance Check Start **********/");

            bool launchIniExist = File.Exists(launchIniPath);
            bool run = false;

            // Controllo se c'è già un processo di questa app attivo
            if (launchIniExist)
            {
                int PID = IniCommands.Read("Info", "PID", -1, launchIniPath).ToInt();

                run = PID == -1 || PID == Process.GetCurrentProcess().Id || !Process.GetProcesses().Any(p => p.Id == PID);

                if (!run)
                {
                    if (Program.appInstance.Debug_Verbose)
                        tsglobal.WriteLog("[" + Program.appInstance.PresentDateAndTime + "] Laucher process found, closing current execution", true);
                }
                else
                {
                    if (Program.appInstance.Debug_Verbose)
                        tsglobal.WriteLog("[" + Program.appInstance.PresentDateAndTime + "] No laucher process found, starting update check", true);
                }
            }
            else
            {
                run = true; // no instance found
                if (Program.appInstance.Debug_Verbose)
                    tsglobal.WriteLog("[" + Program.appInstance.PresentDateAndTime + "] No laucher process found, starting update check", true);
            }

            if (Program.appInstance.Debug_Verbose)
                tsglobal.WriteLog("/********** Single Instance Check End **********/");

            return run;
        }

        /// <summary>
        /// Reruns the whole check, including the single-instance test and the online test.
        /// </summary>
        private void dlUpdate_Click(object sender, EventArgs e)
        {
            validateAndUpdate();
        }

        private void startApp_Click(object sender, EventArgs e)
        {
            StartTs();
        }

        /// <summary>
        /// Makes sure the two helper tools exist under the tools folder, downloading them through
        /// the configured proxy when missing; StartTs calls it only when online.
        /// </summary>
        private async Task CheckTools()
        {
            FileInfo supremoFile = new FileInfo(Program.appInstance.Folders.TS_Folders.Tools + @"lanneVex_Supremo\lanneVex_Supremo.exe");

            if (!supremoFile.Exists)
            {
                if (!supremoFile.Directory.Exists)
                    supremoFile.Directory.Create();

                lLog.Text = tsglobal.GLS(Program.LauncherLanguageSection, "Llog_dwlsupremo");
                string UrlEXE = Program.appInstance.WebHost + "/TimeStudio/files/utility/lanneVex_Supremo.exe";
                Console.Write("start download Supremo....");
                pbStart.Value = 0;
                pbStart.Visible = true;
                var wclient = new WebClient();
                wclient.SetProxy(Program.appInstance.ProxyConf.Proxy);
                wclient.DownloadProgressChanged += wc_tools_ProgressChanged;
                await wclient.DownloadFileTaskAsync(UrlEXE, supremoFile.FullName);
                wclient.Dispose();
                await Task.Delay(500);
                pbStart.Visible = false;
                pbStart.Value = 0;
                Console.WriteLine("ok");
            }

            // Temporary file that receives the zip archive before extraction.
            FileInfo tmp_file = new FileInfo(Path.GetTempFileName());
            FileInfo heidiFile = new FileInfo(Program.appInstance.Folders.TS_Folders.Tools + @"\HeidiSQL\heidisql.exe");

            if (!heidiFile.Exists)
            {
                // A folder without the executable is removed first so the extraction starts from
                // an empty directory; a failed delete is only logged.
                if (heidiFile.Directory.Exists)
                {
                    try
                    {
                        heidiFile.Directory.Delete(true);
                    }
                    catch (Exception err)
                    {
                        tsglobal.WriteException("Download Heidi", err);
                    }
                }

                lLog.Text = tsglobal.GLS(Program.LauncherLanguageSection, "Llog_dwlheidi");
                string UrlEXEH = Program.appInstance.WebHost + "/TimeStudio/files/utility/HeidiSQL.zip";
                Console.Write("start download HeidiSQL....");
                pbStart.Value = 0;
                pbStart.Visible = true;
                var wclient2 = new WebClient();
                wclient2.SetProxy(Program.appInstance.ProxyConf.Proxy);
                wclient2.DownloadProgressChanged += wc_tools_ProgressChanged;
                await wclient2.DownloadFileTaskAsync(UrlEXEH, tmp_file.FullName);
                wclient2.Dispose();
                Console.WriteLine("ok");
                Console.WriteLine("Decompressing HeidiSQL...");
                // The archive is extracted into the tools folder with an empty password, and the
                // temp zip is deleted after.
                SharpZip.ExtractZipFile(tmp_file.FullName, "", Program.appInstance.Folders.TS_Folders.Tools ?? "");
                Console.WriteLine("ok");
                tmp_file.Delete();
                await Task.Delay(500);
                pbStart.Visible = false;
                pbStart.Value = 0;
            }
        }

        /// <summary>
        /// Turns bytes into a percentage: 512000 of 2048000 bytes gives 25. An unknown total is
        /// reported as -1, which makes the value negative and skips the update.
        /// </summary>
        private void wc_tools_ProgressChanged(object sender, DownloadProgressChangedEventArgs e)
        {
            try
            {
                double bytesIn = e.BytesReceived;
                double totalBytes = e.TotalBytesToReceive;
                int perc_c = Convert.ToInt32((bytesIn / totalBytes) * 100);
                if (perc_c >= 0)
                {
                    if (pbStart.Value != perc_c) pbStart.Value = perc_c;
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine("wc_tools_ProgressChanged: exception generated '" + ex.Message + "'");
                MessageBox.Show(
                    tsglobal.GLS(Program.LauncherLanguageSection, "msgbx_dwltoolsfail"),
                    tsglobal.GLS(Program.LauncherLanguageSection, "msgbx_dwltoolsfail_title"),
                    MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Builds the arguments for the main executable, starts it and closes the form, which in
        /// turn exits the launcher.
        /// </summary>
        private async void StartTs()
        {
            if (Program.appInstance.system_online)
                await CheckTools();

            lLog.Text = tsglobal.GLS(Program.LauncherLanguageSection, "Llog_TimeStudioStart");
            string PathToBaseEXE = Program.appInstance.Folders.TS_Folders.TimeStudioInstallation + "TimeStudio_main.exe";
            if (Program.appInstance.Debug_Verbose)
                tsglobal.WriteLog("[Launcher][" + Program.appInstance.PresentDateAndTime + "] Starting TimeStudio MainExe at path " + PathToBaseEXE);

            // Forwards the launcher's own arguments without the executable path: "app.exe -verbose
            // -x" becomes "-debug -x", then "-debug -x -launch -online" when online.
            var tmp = Environment.GetCommandLineArgs();
            tmp[0] = "";
            string args = string.Join(" ", tmp).Trim();
            // The Replace changes any occurrence of the text -verbose, also inside a longer
            // argument.
            args = args.Replace("-verbose", "-debug");

            args += " -launch";

            if (Program.appInstance.system_online)
                args += " -online";

            tsglobal.WriteLog("Launching TimeStudio with args: " + args);

            if (File.Exists(PathToBaseEXE))
                Process.Start(PathToBaseEXE, args)
                    .Dispose();
            else
                MessageBox.Show("");
            Close();
        }

        /// <summary>
        /// The one-millisecond delay makes the method yield once before it sets the label and runs
        /// the library version check.
        /// </summary>
        private async Task<bool> UpdateZk()
        {
            await Task.Delay(1);
            lLog.Text = "Aggiornamento Librerie Esterne...";
            return versionController.check_zk_dll_version();
        }

        /// <summary>
        /// After a proxy is confirmed it is applied to the app and the global, and the update
        /// button is shown so validateAndUpdate can retry the online test through it.
        /// </summary>
        private void btn_proxy_Click(object sender, EventArgs e)
        {
            using (FProxy frm = new FProxy())
            {
                if (frm.ShowDialog() == DialogResult.OK)
                {
                    Program.appInstance.ProxyConf = frm.p;
                    tsglobal.tsProxy = Program.appInstance.ProxyConf;
                    Program.appInstance.SetProxy();
                    btn_proxy.Visible = false;
                    dlUpdate.Visible = true;
                }
            }
        }
    }
}
