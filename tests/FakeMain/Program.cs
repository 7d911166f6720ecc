// Test fixture: stands in for TimeStudio_main.exe in the Launcher's tests. It writes its arguments to
// started.txt beside itself; with -stay it runs until the INI named in the file stay.txt beside it says
// [launcher] shutdown=1 (the uninstall handshake).
using System;
using System.IO;
using System.Threading;

static class FakeMain
{
    static void Main(string[] args)
    {
        string dir = AppDomain.CurrentDomain.BaseDirectory;
        File.AppendAllText(Path.Combine(dir, "started.txt"), string.Join(" ", args) + Environment.NewLine);
        if (Array.IndexOf(args, "-stay") < 0 || !File.Exists(Path.Combine(dir, "stay.txt")))
            return;
        string ini = File.ReadAllText(Path.Combine(dir, "stay.txt")).Trim();
        for (int i = 0; i < 600; i++)
        {
            if (File.Exists(ini) && File.ReadAllText(ini).Contains("shutdown=1"))
                return;
            Thread.Sleep(100);
        }
    }
}
