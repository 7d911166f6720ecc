using System;
using System.Drawing;
using System.Linq;
using telvetix;

namespace CModule
{
    /// <summary>
    /// What every program of the product shares: its code, command-line arguments, debug and demo
    /// flags, proxy, heartbeat, icon, day/night settings and lifecycle state. The launcher's
    /// TS_Launcher and the main program's TS_Application inherit it.
    /// </summary>
    public class appbase : IA_Application
    {
        public appbase(string cod, string sub_app)
        {
            this.cod = cod;
            this.sub_app = sub_app;
        }

        public string cod { get; }
        public string sub_app { get; }
        public bool Debug_Verbose { get; set; }
        public bool Debug { get; set; }
        public bool Demo { get; set; }
        public string UserDomain => Environment.UserDomainName;
        public ts_proxy ProxyConf { get; set; } = new ts_proxy();
        public HeartBeat beat { get; set; }
        public Icon Icon { get; set; }
        public TS_DayNight DayNight { get; set; }
        public EApplicationStatus Status { get; set; }
        /// <summary>
        /// The culture of the program's dates, numbers and day names.
        /// </summary>
        public System.Globalization.CultureInfo Culture { get; set; }

        /// <summary>
        /// The program's arguments after the executable.
        /// </summary>
        public string[] Args = Environment.GetCommandLineArgs().Skip(1).ToArray();

        /// <summary>
        /// An argument is written "-name", "-name=value" or "-name value". With
        /// <paramref name="returnBool"/> the result tells whether "-name" is present; otherwise it is
        /// the value ("" when the argument is missing or has none).
        /// </summary>
        public object GetArg(string arg, bool returnBool = false)
        {
            for (int i = 0; i < Args.Length; i++)
            {
                string a = Args[i].TrimStart('-', '/');
                int sep = a.IndexOfAny(new[] { '=', ':' });
                string name = sep > 0 ? a.Substring(0, sep) : a;
                if (Args[i].Length == a.Length || !name.Equals(arg, StringComparison.OrdinalIgnoreCase))
                    continue;
                if (returnBool)
                    return true;
                if (sep > 0)
                    return a.Substring(sep + 1);
                if (i + 1 < Args.Length && !Args[i + 1].StartsWith("-"))
                    return Args[i + 1];
                return "";
            }
            return returnBool ? (object)false : "";
        }
    }
}
