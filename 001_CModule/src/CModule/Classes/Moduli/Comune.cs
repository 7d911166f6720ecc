/*
 * Module-wide static values: the product code, the version numbers, the running application, a
 * stop flag, the web token, the logger prefix and the pool of used timetable colours. AsyncFunc
 * runs a function on the thread pool and waits for its result.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Diagnostics;
using System.Threading.Tasks;
using System.Windows.Forms;
using CMITech.Client.Entities;
using CModule.Classes;
using CModule.Classes.Database;
using CModule.Classes.Moduli;
using CModule.Classes.Presence;
using CModule.Devices;
using Devart.Data;
using Devart.Data.MySql;
using ToolKit;
using zkemkeeper;

namespace CModule.Classes.Moduli
{
    /// <summary>
    /// Common Module
    /// </summary>
    static public class Comune
    {
        public const string COD_PROD = "005";

        internal const int TS_ver = 1;
        internal const int TS_build = 230;
        internal const int API_ver = 1;
        public const string SUB_APP = "app";

        /// <summary>
        /// It stays null until it is assigned.
        /// </summary>
        public static CTS_Application APP;
        public static bool STOP_ALL = false;

        /// <summary>
        /// A task still busy in localTask is only logged, not cancelled or awaited. The new task
        /// replaces it in localTask so that later callers see it. Reading Result blocks the caller
        /// until FuncExecute finishes.
        /// </summary>
        public static T AsyncFunc<T>(ref Task localTask, Func<T> FuncExecute)
        {
            if (localTask.IsBusy())
                tsglobal.LogWait(ref localTask, "AsyncFunc", "Comune", Environment.StackTrace, "IsBusy", true);
            var nt = Task.Run(FuncExecute);
            localTask = nt;
            if (!nt.IsCompleted)
                tsglobal.LogWait(ref localTask, "AsyncFunc", "Comune", Environment.StackTrace, "", true);

            return nt.Result;
        }

        public static List<Stopwatch> DebugSw = new List<Stopwatch>();

        #region Local variables
        internal static List<CTTColor> used_TTcolors_pool = new List<CTTColor>();
        #endregion
        public static string WEBTOKEN = "";
        public static string Logger_Prefix = "TS";
    }
}
