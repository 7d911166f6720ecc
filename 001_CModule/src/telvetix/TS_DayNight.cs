using System;
using System.Data;
using ToolKit;

namespace telvetix
{
    /// <summary>
    /// Night-time settings of the calculation, the ts_settings row with Cod 1: Val1 whether night time
    /// is counted apart, Val2 and Val3 the start and end of the night in minutes from midnight.
    /// </summary>
    public class TS_DayNight
    {
        public bool Active = false;
        public TimeSpan NightStart = TimeSpan.FromMinutes(1320);
        public TimeSpan NightEnd = TimeSpan.FromMinutes(480);

        public void Load()
        {
            DataTable dt = mysql.FillDT("SELECT Val1, Val2, Val3 FROM ts_settings WHERE Cod = 1");
            if (dt == null || dt.Rows.Count == 0)
                return;
            DataRow dr = dt.Rows[0];
            Active = dr["Val1"].ToBool();
            NightStart = TimeSpan.FromMinutes(dr["Val2"].ToInt());
            NightEnd = TimeSpan.FromMinutes(dr["Val3"].ToInt());
        }

        public void Save()
        {
            mysql.Execute("UPDATE ts_settings SET Val1 = @active, Val2 = @start, Val3 = @end WHERE Cod = 1",
                Active ? "1" : "0", ((int)NightStart.TotalMinutes).ToString(), ((int)NightEnd.TotalMinutes).ToString());
        }
    }
}
