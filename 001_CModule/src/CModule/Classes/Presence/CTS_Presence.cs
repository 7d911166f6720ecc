/*
 * Represents one presence span by pairing an entrance record with an exit record. It formats
 * either end as "HH:mm" and tests whether a moment falls strictly inside the span. Corrected times
 * (Corrections.logTime) are used by default, and raw logTime only when asked for.
 */
using System;
using telvetix;

namespace CModule.Classes.Presence;

public class CTS_Presence
{
    public TS_Record EntranceRecord;

    public TS_Record ExitRecord;

    public bool StartsDuringDay;

    /// <summary>
    /// True when the corrected entrance and exit fall on different calendar dates, e.g. entry at
    /// 22:00 and exit at 06:00 the next day.
    /// </summary>
    public bool ExitInNextDay => EntranceRecord.Corrections.logTime.Date != ExitRecord.Corrections.logTime.Date;

    public CTS_Presence()
    {
    }

    public string WriteRecordTime(ts_directions Direction, bool ShowRealRecordTime = false)
    {
        switch (Direction)
        {
            case ts_directions.Entrance:
                if (!ShowRealRecordTime)
                {
                    return EntranceRecord.Corrections.logTime.ToString("HH:mm");
                }

                return EntranceRecord.logTime.ToString("HH:mm");
            case ts_directions.Exit:
                // Next-day exits are wrapped in parentheses, e.g. "(06:00)". The date check uses
                // corrected times even when the raw time is printed.
                if (ExitInNextDay)
                {
                    if (!ShowRealRecordTime)
                    {
                        return "(" + ExitRecord.Corrections.logTime.ToString("HH:mm") + ")";
                    }

                    return "(" + ExitRecord.logTime.ToString("HH:mm") + ")";
                }

                if (!ShowRealRecordTime)
                {
                    return ExitRecord.Corrections.logTime.ToString("HH:mm");
                }

                return ExitRecord.logTime.ToString("HH:mm");
            default:
                return "";
        }
    }

    public CTS_Presence(ref TS_Record Ent, ref TS_Record Usc)
    {
        EntranceRecord = Ent;
        ExitRecord = Usc;
    }

    public bool TimeWithinPresence(DateTime TimeToCheck)
    {
        // Both bounds are exclusive, so a time equal to the entrance or exit returns false.
        return TimeToCheck > EntranceRecord.Corrections.logTime && TimeToCheck < ExitRecord.Corrections.logTime;
    }

    public DateTime Day => EntranceRecord.Day;
}
