/*
 * Holds a rule set's calendar list and its calculation settings, both settable.
 */
using System.Collections.Generic;
using CModule.Classes.Presence;
using CModule.Classes;

namespace telvetix
{
    public interface ITS_Rules
    {
        List<CTS_Calendar> Calendars { get; set; }
        CTS_CalculationSettings CalculationOptions { get; set; }
    }
}
