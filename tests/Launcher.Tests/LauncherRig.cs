using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.IO.Compression;
using System.Linq;
using CModule;

namespace Launcher.Tests
{
    /// <summary>
    /// One launcher run: an OS user (its own HOME), a copy of the launcher's program folder, and the
    /// web stand-in serving an installation, the launcher and the utilities.
    /// </summary>
    public sealed class LauncherRig : IDisposable
    {
        static readonly string Bin = AppDomain.CurrentDomain.BaseDirectory;
        public readonly string Dir = Path.Combine(Path.GetTempPath(), "launcher-test-" + Guid.NewGuid().ToString("N"));
        public string Home => Path.Combine(Dir, "home");
        public string ProgramDir => Path.Combine(Dir, "program");
        public string ServerFiles => Path.Combine(Dir, "server", "TimeStudio", "files");
        public string UserLocal => Path.Combine(Home, ".local", "share", "iAccess", "TimeStudio");
        public string Installation => Path.Combine(UserLocal, "bin");
        public string Tools => Path.Combine(UserLocal, "Tools");
        public string StartedFile => Path.Combine(Installation, "started.txt");
        public static string AppData => tsglobal.Folder.App;
        public string DriverLog => Path.Combine(Dir, "driver.log");
        public int Port;
        public readonly Dictionary<string, string> ExtraEnvironment = new Dictionary<string, string>();
        Process server;
        // the machine's settings and users, put back as they were found
        static readonly string[] MachineFiles = { IniCommands.iniPath, AppData + "users.json" };
        readonly byte[][] found = MachineFiles.Select(f => File.Exists(f) ? File.ReadAllBytes(f) : null).ToArray();

        public LauncherRig()
        {
            if (Directory.Exists(AppData))
                Directory.Delete(AppData, true);
            Directory.CreateDirectory(Home);
            Directory.CreateDirectory(ProgramDir);
            foreach (string f in Directory.GetFiles(Bin).Where(f => f.EndsWith(".dll") || f.EndsWith(".exe") || f.EndsWith(".config") || f.EndsWith(".so")))
                File.Copy(f, Path.Combine(ProgramDir, Path.GetFileName(f)));

            Put("installation/TimeStudio_main.exe", File.ReadAllBytes(Path.Combine(Bin, "TimeStudio_main.exe")));
            Put("installation/data/readme.txt", new byte[] { 1, 2, 3 });
            Put("launcher/Launcher.exe", File.ReadAllBytes(Path.Combine(ProgramDir, "Launcher.exe")));
            Put("utility/lanneVex_Supremo.exe", new byte[] { 4, 5, 6 });
            using (var ms = new MemoryStream())
            {
                using (var zip = new ZipArchive(ms, ZipArchiveMode.Create, true))
                using (var w = new StreamWriter(zip.CreateEntry("HeidiSQL/heidisql.exe").Open()))
                    w.Write("heidi");
                Put("utility/HeidiSQL.zip", ms.ToArray());
            }

            var psi = new ProcessStartInfo("mono", $"\"{Path.Combine(Bin, "WebServer.exe")}\" --root \"{Path.Combine(Dir, "server")}\" --port 0")
            { UseShellExecute = false, RedirectStandardOutput = true };
            server = Process.Start(psi);
            string line = server.StandardOutput.ReadLine();
            Port = int.Parse(line.Substring(line.LastIndexOf(':') + 1).TrimEnd('/'));
            SetServer("http://127.0.0.1:" + Port);
        }

        public void Put(string path, byte[] data)
        {
            string target = Path.Combine(ServerFiles, path);
            Directory.CreateDirectory(Path.GetDirectoryName(target));
            File.WriteAllBytes(target, data);
        }

        /// <summary>
        /// Points the launcher's settings at a host: WebHost and the test URL.
        /// </summary>
        public void SetServer(string host)
        {
            IniCommands.Write("launcher", "WebHost", host, IniCommands.iniPath);
            IniCommands.Write("launcher", "URL_Test", host + "/services/testproxy.php", IniCommands.iniPath);
        }

        /// <summary>
        /// Copies the served installation into the user's installation folder.
        /// </summary>
        public void Install()
        {
            foreach (string f in Directory.GetFiles(Path.Combine(ServerFiles, "installation"), "*", SearchOption.AllDirectories))
            {
                string target = Installation + f.Substring(Path.Combine(ServerFiles, "installation").Length);
                Directory.CreateDirectory(Path.GetDirectoryName(target));
                File.Copy(f, target, true);
            }
        }

        ProcessStartInfo StartInfo(string exe, string args, string script)
        {
            // Mono runs a managed .exe itself, under the program's name (GetProcessesByName finds it)
            var psi = new ProcessStartInfo(Path.Combine(ProgramDir, exe), args) { UseShellExecute = false };
            psi.EnvironmentVariables["HOME"] = Home;
            psi.EnvironmentVariables["TMPDIR"] = Dir;
            psi.EnvironmentVariables["MONO_IOMAP"] = "all";
            psi.EnvironmentVariables["Username"] = Environment.UserName;
            psi.EnvironmentVariables["DRIVER_LOG"] = DriverLog;
            foreach (var pair in ExtraEnvironment)
                psi.EnvironmentVariables[pair.Key] = pair.Value;
            if (script != null)
            {
                File.WriteAllText(Path.Combine(Dir, "script.txt"), script);
                psi.EnvironmentVariables["DRIVER_SCRIPT"] = Path.Combine(Dir, "script.txt");
            }
            return psi;
        }

        /// <summary>
        /// Runs Launcher.exe as a user starts it and returns its exit code.
        /// </summary>
        public int Run(string args = "", int seconds = 60)
        {
            return Wait(Process.Start(StartInfo("Launcher.exe", args, null)), seconds);
        }

        /// <summary>
        /// Runs the launcher's window through the UI driver with a script; returns the exit code.
        /// </summary>
        public int Drive(string script, string args = "", int seconds = 60)
        {
            return Wait(Process.Start(StartInfo("LauncherDriver.exe", args, script)), seconds);
        }

        /// <summary>
        /// Starts the installed TimeStudio_main.exe as a running main program. Windows names a process
        /// after its program, Mono after the runtime's file (/proc/PID/exe): a copy of the runtime named
        /// TimeStudio_main gives the process the name the launcher looks for.
        /// </summary>
        public Process StartMain(string args)
        {
            string runtime = Path.Combine(Dir, "runtime", "TimeStudio_main");
            Directory.CreateDirectory(Path.GetDirectoryName(runtime));
            File.Copy(Path.Combine(Path.GetDirectoryName(typeof(object).Assembly.Location), "..", "..", "..", "bin", "mono-sgen"), runtime);
            var psi = StartInfo("", "", null);
            psi.FileName = runtime;
            psi.Arguments = $"\"{Path.Combine(Installation, "TimeStudio_main.exe")}\" {args}";
            return Process.Start(psi);
        }

        static int Wait(Process p, int seconds)
        {
            if (!p.WaitForExit(seconds * 1000))
            {
                p.Kill();
                throw new TimeoutException("the launcher did not end");
            }
            return p.ExitCode;
        }

        public string[] DriverLines => File.Exists(DriverLog) ? File.ReadAllLines(DriverLog) : new string[0];

        public string[] Requests => File.ReadAllLines(Path.Combine(Dir, "server", "requests.log"));

        public static string Md5(string path)
        {
            return Launcher.VersionController.MD5Hash(path);
        }

        public void Dispose()
        {
            try { server.Kill(); } catch (InvalidOperationException) { }
            for (int i = 0; i < MachineFiles.Length; i++)
            {
                if (found[i] != null)
                {
                    Directory.CreateDirectory(AppData);
                    File.WriteAllBytes(MachineFiles[i], found[i]);
                }
                else if (File.Exists(MachineFiles[i]))
                    File.Delete(MachineFiles[i]);
            }
            try { Directory.Delete(Dir, true); } catch (IOException) { }
        }
    }
}
