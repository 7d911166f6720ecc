using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Threading;
using CModule;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace Launcher.Tests
{
    /// <summary>
    /// The launcher's jobs, each through Launcher.exe (or its window under the UI driver) against the
    /// web stand-in.
    /// </summary>
    public class LauncherJobsTests
    {
        [Fact]
        public void Start_UpToDate_StartsMainWithLaunchAndOnline()
        {
            using (var rig = new LauncherRig())
            {
                rig.Install();
                // With -verbose the main program also receives -debug, and launch.ini in tmp is
                // gone once the launcher has ended.
                Assert.Equal(0, rig.Run("-verbose"));
                Assert.Equal("-debug -launch -online", File.ReadAllText(rig.StartedFile).Trim());
                Assert.False(File.Exists(LauncherRig.AppData + "tmp/launch.ini"));
            }
        }

        [Fact]
        public void Start_WindowShowsTheTranslatedTexts()
        {
            using (var rig = new LauncherRig())
            {
                rig.Install();
                Assert.Equal(0, rig.Drive(""));
                // The driver writes the window's title and icon as its first line, before any
                // state line.
                Assert.Equal("title: Launcher, icon: {Width=32, Height=32}", rig.DriverLines[0]);
                Assert.Contains("state: The software is up to date |", rig.DriverLines);
                Assert.Contains("state: Downloading the remote assistance tool... |", rig.DriverLines);
            }
        }

        [Fact]
        public void Offline_ShowsStartAndProxy_StartRunsTheInstalledMain()
        {
            using (var rig = new LauncherRig())
            {
                rig.Install();
                // Nothing listens on port 1 of the loopback address, so the launcher goes offline,
                // shows start and proxy, and starts main without -online.
                rig.SetServer("http://127.0.0.1:1");
                Assert.Equal(0, rig.Drive("click FMain.startApp"));
                Assert.Contains("state: Connection impossible | startApp btn_proxy", rig.DriverLines);
                Assert.Equal("-launch", File.ReadAllText(rig.StartedFile).Trim());
            }
        }

        [Fact]
        public void ProxyDialog_TestThenSave_WritesIni_AndUpdateRunsTheChecksThroughTheProxy()
        {
            using (var rig = new LauncherRig())
            {
                rig.Install();
                // a host only the proxy (the stand-in itself) can reach
                rig.SetServer("http://update.example:" + rig.Port);
                // The script holds one driver command per line, run in order, so Test comes before
                // Save and the update comes after the settings are saved.
                Assert.Equal(0, rig.Drive(string.Join("\n",
                    "click FMain.btn_proxy",
                    "check FProxy.rb_proxy_on",
                    "type FProxy.tb_proxy_url http://127.0.0.1",
                    "type FProxy.nud_port " + rig.Port,
                    "check FProxy.rb_proxy_cred_manual",
                    "type FProxy.tb_proxy_user user",
                    "type FProxy.tb_proxy_psw pw",
                    "click FProxy.Bu_Test",
                    "click FProxy.Bu_Save",
                    "click FMain.dlUpdate")));
                Assert.Contains(rig.DriverLines, l => l.StartsWith("msgbox: Valid proxy: Connection succeeded"));
                Assert.Equal("2", IniCommands.Read("proxy", "Mode", "", "").ToString());
                Assert.Equal(rig.Port.ToString(), IniCommands.Read("proxy", "Port", "", "").ToString());
                // The password is not stored in the INI as the plain text that was typed.
                Assert.NotEqual("pw", IniCommands.Read("proxy", "Psw", "", "").ToString());
                Assert.Equal("-launch -online", File.ReadAllText(rig.StartedFile).Trim());
                // The request log shows hashlist.php fetched through the proxy with status 200.
                Assert.Contains(rig.Requests, r => r.Contains("hashlist.php") && r.Contains("\"proxied\":true") && r.Contains("\"status\":200"));
            }
        }

        [Fact]
        public void ProxyDialog_ShowsTheSavedSettings_AndSaveStaysOffWhenTheTestFails()
        {
            using (var rig = new LauncherRig())
            {
                rig.Install();
                rig.SetServer("http://update.example:" + rig.Port);
                // A manual proxy on port 1 is written before the window opens, so the dialog shows
                // these settings, the connection test fails, and Save stays disabled.
                new ts_proxy(ts_proxy_mode.manual, "http://127.0.0.1", 1, ts_proxy_credentials.off).set_ini(IniCommands.iniPath);
                Assert.Equal(0, rig.Drive(string.Join("\n", "click FMain.btn_proxy", "show FProxy.tb_proxy_url", "show FProxy.rb_proxy_on",
                    "click FProxy.Bu_Test", "show FProxy.Bu_Save", "click FProxy.quit", "click FMain.startApp")));
                Assert.Contains("show: FProxy.tb_proxy_url text=http://127.0.0.1 checked= enabled=True", rig.DriverLines);
                Assert.Contains("show: FProxy.rb_proxy_on text=Manual proxy checked=True enabled=True", rig.DriverLines);
                Assert.Contains(rig.DriverLines, l => l.StartsWith("msgbox: Connection failed: Check the settings entered"));
                Assert.Contains("show: FProxy.Bu_Save text=Save checked= enabled=False", rig.DriverLines);
            }
        }

        [Fact]
        public void SelfUpdate_DownloadsTheOfferedLauncher_AndRestarts()
        {
            using (var rig = new LauncherRig())
            {
                rig.Install();
                // The offered launcher is the current file with 16 more bytes, so its content
                // differs and the launcher replaces itself.
                byte[] newer = File.ReadAllBytes(Path.Combine(rig.ProgramDir, "Launcher.exe")).Concat(new byte[16]).ToArray();
                rig.Put("launcher/Launcher.exe", newer);
                Assert.Equal(0, rig.Run());
                // The restarted launcher starts main after the first process has ended, so the
                // test polls for started.txt for up to 30 seconds.
                for (int i = 0; i < 300 && !File.Exists(rig.StartedFile); i++)
                    Thread.Sleep(100);
                Assert.Equal(newer, File.ReadAllBytes(Path.Combine(rig.ProgramDir, "Launcher.exe")));
                Assert.Equal("-launch -online", File.ReadAllText(rig.StartedFile).Trim());
            }
        }

        [Fact]
        public void Integrity_MissingAndChangedFilesAreDownloaded_ThenMainStarts()
        {
            using (var rig = new LauncherRig())
            {
                // No Install here: the main program holds content that does not match, and
                // data/readme.txt is missing.
                Directory.CreateDirectory(rig.Installation);
                File.WriteAllText(Path.Combine(rig.Installation, "TimeStudio_main.exe"), "old");
                Assert.Equal(0, rig.Drive(""));
                Assert.Equal(LauncherRig.Md5(Path.Combine(rig.ServerFiles, "installation", "data", "readme.txt")),
                    LauncherRig.Md5(Path.Combine(rig.Installation, "data", "readme.txt")));
                Assert.Contains("state: Update completed |", rig.DriverLines);
                Assert.Contains(rig.DriverLines, l => l.StartsWith("progress: ") && l != "progress: 0");
                Assert.Equal("-launch -online", File.ReadAllText(rig.StartedFile).Trim());
            }
        }

        [Fact]
        public void Integrity_FileNotMatchingTheListOrNotOnTheServer_ShowsFailureAndStart()
        {
            // data/readme.txt downloads with another hash; the server has no data/gone.txt (404)
            foreach (string file in new[] { "data/readme.txt", "data/gone.txt" })
                using (var rig = new LauncherRig())
                {
                    rig.Install();
                    // The served hash list is replaced by one that names only this file.
                    rig.Put("hashlist.json", System.Text.Encoding.UTF8.GetBytes(
                        "{\"launcher\":\"\",\"files\":{\"" + file + "\":\"00000000000000000000000000000000\"}}"));
                    Assert.Equal(0, rig.Drive("click FMain.startApp"));
                    Assert.Contains("state: Update failed | startApp", rig.DriverLines);
                    // After a failed update, clicking start still starts main.
                    Assert.True(File.Exists(rig.StartedFile));
                }
        }

        [Fact]
        public void Tools_AreDownloaded_AndTheZipExtracted()
        {
            using (var rig = new LauncherRig())
            {
                rig.Install();
                Assert.Equal(0, rig.Run());
                // Each utility goes into a folder of its own under Tools, and the zip is extracted
                // there.
                Assert.Equal(new byte[] { 4, 5, 6 }, File.ReadAllBytes(Path.Combine(rig.Tools, "lanneVex_Supremo", "lanneVex_Supremo.exe")));
                Assert.Equal("heidi", File.ReadAllText(Path.Combine(rig.Tools, "HeidiSQL", "heidisql.exe")));
            }
        }

        [Fact]
        public void UsersJson_RecordsEachUserOnce_KeepingTheOthers()
        {
            using (var rig = new LauncherRig())
            {
                rig.Install();
                string json = LauncherRig.AppData + "users.json";
                // Another user's entry is already present before the two runs.
                File.WriteAllText(json, "[{\"username\":\"other\",\"domainName\":\"D\",\"folder\":\"/home/other\"}]");
                Assert.Equal(0, rig.Run());
                Assert.Equal(0, rig.Run());
                var users = ToolKit.extensions.FromJson<List<FMain.UserInWindows>>(File.ReadAllText(json));
                // Two runs record the current user once, after the entry that was already there;
                // rig.Home is this user's folder because the rig sets HOME.
                Assert.Equal(new[] { "/home/other", rig.Home }, users.Select(u => u.folder));
                Assert.Equal(Environment.UserName, users[1].username);
            }
        }

        [Fact]
        public void DiskSpace_TooLittle_WarnsAndExitsWithItsCode()
        {
            using (var rig = new LauncherRig())
            {
                rig.Install();
                string shim = Path.Combine(rig.Dir, "lowdisk.so");
                // gcc builds a shared library from lowdisk.c beside the test binaries; set as
                // LD_PRELOAD, it is loaded into the driven process, and the launcher then finds
                // too little free space.
                Process.Start("gcc", $"-shared -fPIC -o \"{shim}\" \"{Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "lowdisk.c")}\" -ldl").WaitForExit();
                rig.ExtraEnvironment["LD_PRELOAD"] = shim;
                Assert.Equal((int)ExitCodes.DiskSpaceInsufficient, rig.Drive(""));
                Assert.Contains("msgbox: Disk space: Not enough free space on drive /", rig.DriverLines);
                Assert.False(File.Exists(rig.StartedFile));
            }
        }

        [Fact]
        public void SingleInstance_ALiveLauncherInLaunchIni_ClosesTheSecond()
        {
            using (var rig = new LauncherRig())
            {
                rig.Install();
                // The test process's own id is recorded as the launcher already running, so the
                // launcher takes it as alive, exits with 0 and starts nothing.
                IniCommands.Write("Info", "PID", Process.GetCurrentProcess().Id.ToString(), LauncherRig.AppData + "tmp/launch.ini");
                Assert.Equal(0, rig.Run());
                Assert.False(File.Exists(rig.StartedFile));
            }
        }

        [Fact]
        public void Uninstall_WaitsForMainToShutDown_ThenRemovesEachUsersInstallation()
        {
            using (var rig = new LauncherRig())
            {
                rig.Install();
                string other = Path.Combine(rig.Dir, "other");
                // The other user's installation has the same relative path under their folder as
                // this user's.
                string otherInstallation = Path.Combine(other, ".local", "share", "iAccess", "TimeStudio", "bin");
                Directory.CreateDirectory(otherInstallation);
                File.WriteAllText(LauncherRig.AppData + "users.json", "[{\"username\":\"other\",\"domainName\":\"D\",\"folder\":\"" + other + "\"}]");
                File.WriteAllText(Path.Combine(rig.Installation, "stay.txt"), IniCommands.iniPath);
                // StartMain runs a copy of the runtime named TimeStudio_main, so the launcher
                // finds the process by that name.
                Process main = rig.StartMain("-stay");
                for (int i = 0; i < 100 && !File.Exists(rig.StartedFile); i++)
                    Thread.Sleep(100);

                // By the end of the uninstall, main has exited after the running-program state was
                // shown, shutdown is back to 0, the exit code file holds 0, and both installations
                // are removed.
                Assert.Equal(0, rig.Drive("", "-uninstall"));
                Assert.Contains("state: The program is running: close it to continue |", rig.DriverLines);
                Assert.True(main.HasExited);
                Assert.Equal("0", IniCommands.Read("launcher", "shutdown", "", "").ToString());
                Assert.Equal("0", File.ReadAllText(Path.Combine(rig.Dir, "TsLauncherUninstallEC.txt")));
                Assert.False(Directory.Exists(rig.UserLocal));
                Assert.False(Directory.Exists(otherInstallation));
            }
        }

        [Fact]
        public void StartScript_SecondStart_PointsTheLauncherAtTheServerItStarted()
        {
            using (var rig = new LauncherRig())
            {
                // The repository root is five levels above the test binaries.
                string repo = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", ".."));
                // a previous run's port file; the build is there (dotnet does nothing), and "mono Launcher.exe"
                // only reaches the test URL of the settings, as the launcher does first
                Directory.CreateDirectory(Path.Combine(repo, ".build", "web"));
                // A stale port file from an earlier run, pointing at a port where nothing listens.
                File.WriteAllText(Path.Combine(repo, ".build", "web", "port"), "1");
                File.WriteAllText(Path.Combine(rig.Dir, "dotnet"), "#!/bin/sh\n");
                // For Launcher.exe the fake mono only fetches URL_Test from the INI, and its exit
                // status is curl's, which fails when nothing answers; for anything else it removes
                // the first PATH entry, the rig folder, and runs the real mono.
                File.WriteAllText(Path.Combine(rig.Dir, "mono"), "#!/bin/sh\ncase \"$1\" in *Launcher.exe) exec curl -so /dev/null \"$(sed -n 's/^URL_Test=//p' "
                    + IniCommands.iniPath + ")\";; esac\nPATH=${PATH#*:} exec mono \"$@\"\n");
                Process.Start("chmod", $"+x {rig.Dir}/dotnet {rig.Dir}/mono").WaitForExit();
                var psi = new ProcessStartInfo("bash", Path.Combine(repo, "start.sh")) { UseShellExecute = false };
                // The rig folder comes first on PATH, so start.sh finds the fake dotnet and mono.
                psi.EnvironmentVariables["PATH"] = rig.Dir + ":" + Environment.GetEnvironmentVariable("PATH");
                Process start = Process.Start(psi);
                Assert.True(start.WaitForExit(120000));
                Assert.Equal(0, start.ExitCode);
            }
        }

        [Fact]
        public void Tests_LeaveTheMachinesSettingsAndUsersAsTheyFoundThem()
        {
            string[] files = { IniCommands.iniPath, LauncherRig.AppData + "users.json" };
            // A null entry stands for a file that did not exist before; the comparison afterwards
            // needs the same file to be absent again.
            byte[][] before = files.Select(f => File.Exists(f) ? File.ReadAllBytes(f) : null).ToArray();
            using (var rig = new LauncherRig())
            {
                rig.Install();
                Assert.Equal(0, rig.Run());
            }
            Assert.Equal(before, files.Select(f => File.Exists(f) ? File.ReadAllBytes(f) : null));
        }
    }
}
