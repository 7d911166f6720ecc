using CMITech.Client.Entities;
using CModule.Classes;
using CModule.Classes.Database;
using CModule.Classes.Moduli;
using CModule.Classes.Presence;
using CModule.Devices;
using CModule.Interfaces;
using Devart.Data.MySql;
using ICSharpCode.SharpZipLib.Zip;
using iTextSharp.text;
using iTextSharp.text.pdf;
using Microsoft.VisualBasic;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using System.Collections.Concurrent;
using System.Dynamic;
using System.Windows.Forms;
using zkemkeeper;
using ToolKit;
using Microsoft.VisualBasic.CompilerServices;

namespace CModule
{
    /// <summary>
    /// What the presence classes need of the running application (Comune.APP): its PC token and the
    /// names of the days in its language. The main program's application object implements it.
    /// </summary>
    public interface CTS_Application
    {
        string PCTOKEN { get; }
        string WriteDay(System.DayOfWeek day);
    }

    #region ENUMS
    public enum EFillDirection
    {
        Upwards,
        Downwards,
        Both
    }
    /// <summary>
    /// Closed is 0, so an unset value reads as Closed.
    /// </summary>
    public enum EBeatingState
    {
        Closed = 0,
        Idle = 1,
        Starting = 2,
        Closing = 3
    }
    #endregion
}

namespace CModule.Devices
{
    public enum EDeviceWorkcodeMode
    {
        use_original = 0,
        force_if_unset = 1,
        force_always = 2
    }
}

namespace CModule.Classes
{
    public enum ETimePointType
    {
        /// <summary>
        /// GenerateVirtualRecord turns StartService into an entrance and every other type into an
        /// exit.
        /// </summary>
        StartService = 1,
        EndService = 2,
        Record = 3,
        /// <summary>
        /// Only PartialFlexPoint creates these two types, from StartService and EndService
        /// respectively.
        /// </summary>
        PartialFlexStart = 4,
        PartialFlexStop = 5,
        StartDayHours = 6, /* No longer used */
        StartNightHours = 7 /* No longer used */

    }
}

namespace CModule.Classes.Presence
{
    public enum EPauseMinServiceMode
    {
        servizio = 0,
        ordinario = 1,
        straordinario = 2
    }
    public enum EAutoBreakContainerType
    {
        DayOrdinario = 0,
        NightOrdinario = 1,
        DayStraordinario = 2,
        NightStraordinario = 3
    }
    public enum EAutoBreakRemoveFrom
    {
        Auto = 0,
        Day = 1,
        Night = 2
    }
    public enum EPeriodType
    {
        Service = 0,
        Break = 1
    }
    public enum EPauseMode
    {
        @fixed = 0,
        flexible = 1
    }
    public enum EPreferenceInDay
    {
        Day = 0,
        Night = 1
    }
    public enum EDayOrNightPrecedence
    {
        Day = 0,
        Night = 1
    }
    /// <summary>
    /// Lo scopo di questo enum ora 2 - può prendere 3 forme: time, pause, timewithpause:
    /// 1. ha un coefficente di moltiplicazione orario - queste sono le days. C'è una select inziale e il prezzo diventa un blocco unico il giorno
    /// 2. e i pause: coefficente orario = li escludo per default - sono comunque mantenuti in memoria.
    /// 3 - Timewithpause mantiene un tempo con delle pause rappresentative (usando tt)
    /// Queste è l'unico modo di fare funzionare il report.
    /// </summary>
    public enum ESegmentType
    {
        Time = 0,
        Pause = 1,
        TimeWithPause = 2
    }

    public enum ETimeFlexibility
    {
        disabled = 0,
        @partial = 1,
        full_daily = 2,
        full_weekly = 3
    }

    /// <summary>
    /// This is the value held by each time point's Precision. Numerically, fill_and_flip equals
    /// fill_records plus flip_records (1 + 2 = 3), but the enum is not marked as flags.
    /// </summary>
    public enum ETimePrecision
    {
        max_precision = 0,
        fill_records = 1,
        flip_records = 2,
        fill_and_flip = 3,
        max_correction = 4
    }
}
