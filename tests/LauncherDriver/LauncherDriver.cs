// Test helper: starts the Launcher's window the way Launcher.Program.Main does, then, on a UI timer,
// plays the script named by DRIVER_SCRIPT (one step a line) and writes to DRIVER_LOG what a user sees:
// the status text, which buttons show, and every message box (closed with its default button).
//   when <Form>.<control>        wait until the control is visible
//   click <Form>.<control>       press a button
//   check <Form>.<control>       tick a radio button or check box
//   type <Form>.<control> <text> set a text box or number box
//   show <Form>.<control>        write the control's text, check state and whether it is enabled
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Reflection;
using System.Windows.Forms;
using CModule;
using Launcher;

static class LauncherDriver
{
    static readonly string LogPath = Environment.GetEnvironmentVariable("DRIVER_LOG");
    static Queue<string> script;
    static string lastState = "";
    static int lastProgress = -1;

    [STAThread]
    static void Main()
    {
        Application.EnableVisualStyles();
        Application.SetCompatibleTextRenderingDefault(false);
        ServicePointManager.SecurityProtocol = SecurityProtocolType.Tls12;
        string scriptPath = Environment.GetEnvironmentVariable("DRIVER_SCRIPT");
        script = new Queue<string>(scriptPath != null && File.Exists(scriptPath) ? File.ReadAllLines(scriptPath).Where(l => l.Trim().Length > 0) : new string[0]);

        var app = new TS_Launcher();
        typeof(FMain).Assembly.GetType("Launcher.Program").GetField("appInstance").SetValue(null, app);
        tsglobal.Iapp = app;

        var timer = new Timer { Interval = 100 };
        timer.Tick += (s, e) => Step();
        timer.Start();
        SingleInstance.SingleApplication.Run(new FMain());
    }

    static void Log(string line)
    {
        File.AppendAllText(LogPath, line + Environment.NewLine);
    }

    static object Field(object owner, string name)
    {
        return owner.GetType().GetField(name, BindingFlags.Instance | BindingFlags.NonPublic | BindingFlags.Public)?.GetValue(owner);
    }

    static Control Find(string target)
    {
        string[] parts = target.Split('.');
        Form form = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f.GetType().Name == parts[0]);
        return form == null ? null : Field(form, parts[1]) as Control;
    }

    static void Step()
    {
        foreach (Form box in Application.OpenForms.Cast<Form>().Where(f => f.GetType().Name == "MessageBoxForm").ToList())
        {
            Log("msgbox: " + box.Text + ": " + Field(box, "msgbox_text"));
            box.DialogResult = DialogResult.OK;
            box.Close();
            // disposed here: Mono would finalize it at exit, after GDI+ and X11 are shut down, and crash
            box.Dispose();
            return;
        }

        Form main = Application.OpenForms.Cast<Form>().FirstOrDefault(f => f is FMain);
        if (main != null)
        {
            string state = "state: " + ((Control)Field(main, "lLog")).Text + " |"
                + string.Concat(new[] { "startApp", "dlUpdate", "btn_proxy" }.Where(b => ((Control)Field(main, b)).Visible).Select(b => " " + b));
            if (state != lastState)
            {
                if (lastState == "")
                    Log("title: " + main.Text + ", icon: " + main.Icon?.Size);
                Log(lastState = state);
            }
            var bar = (ProgressBar)Field(main, "pbStart");
            if (bar.Visible && bar.Value != lastProgress)
                Log("progress: " + (lastProgress = bar.Value));
        }

        if (script.Count == 0)
            return;
        string[] step = script.Peek().Split(new[] { ' ' }, 3);
        Control control = Find(step[1]);
        if (control == null || !control.Visible)
            return;
        script.Dequeue();
        Log("step: " + string.Join(" ", step));
        switch (step[0])
        {
            case "click":
                // after this tick returns: a click may open a modal dialog, and the timer waits for its tick
                control.BeginInvoke(new Action(((Button)control).PerformClick));
                break;
            case "check":
                if (control is RadioButton radio) radio.Checked = true;
                else ((CheckBox)control).Checked = true;
                break;
            case "show":
                Log($"show: {step[1]} text={control.Text} checked={(control as RadioButton)?.Checked ?? (control as CheckBox)?.Checked} enabled={control.Enabled}");
                break;
            case "type":
                if (control is NumericUpDown number) number.Value = decimal.Parse(step[2]);
                else control.Text = step[2];
                break;
        }
    }
}
