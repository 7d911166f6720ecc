/*
 * Holds one day's service and pause totals, a start-to-end time window and a validity flag; Clear
 * resets them, and the constructor calls it.
 */
using System;

namespace CModule.Classes.Presence
{
    public class CTimeTableValidationDay
    {
        public int TotalService { get; set; }
        public int TotalPause { get; set; }
        public TimeSpan EndTime { get; set; }
        public TimeSpan StartTime { get; set; }
        public bool Valid { get; set; }

        public CTimeTableValidationDay()
        {
            Clear();
        }

        public void Clear()
        {
            TotalService = 0;
            TotalPause = 0;
            EndTime = TimeSpan.Zero;
            StartTime = TimeSpan.Zero;
            // A reset day counts as valid until a caller sets this false.
            Valid = true;
        }
    }
}
