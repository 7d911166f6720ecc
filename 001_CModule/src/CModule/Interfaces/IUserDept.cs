/*
 * Describes a user or department node by number, id and parent id. Its Calendars and Absences
 * lists are filled for a date range by FillCalendars and FillAbsences.
 */
using System;
using System.Collections.Generic;
using telvetix;

namespace CModule.Interfaces
{
    public interface IUserDept
    {
        int num { get; set; }
        UserDeptType type { get; }
        string FullName { get; }
        int id { get; set; }
        int parent_id { get; set; }
        bool IsMinimal { get; set; }
        List<Classes.Presence.CTS_Calendar> Calendars { get; set; }
        List<Classes.Presence.CUserSchedulesEx> Absences { get; set; }
        void FillCalendars(DateTime DateStart, DateTime DateEnd);
        void FillAbsences(DateTime DateStart, DateTime DateEnd);
    }
}
