using System;
using System.Collections.Generic;
using System.Data;
using CModule.Classes.Presence;
using Devart.Data.MySql;
using ToolKit;

namespace telvetix
{
    public partial class CTS_User
    {
        public void FillCalendars(DateTime StartDate, DateTime EndDate)
        {
            using (MySqlConnection cn = mysql.NewCN())
            {
                FillCalendars(cn, StartDate, EndDate);
            }
        }

        /// <summary>
        /// Replaces Calendars with the user's own schedules (ts_schedules of type user) that overlap the
        /// period; without both dates, with all of them.
        /// </summary>
        public void FillCalendars(MySqlConnection cn, DateTime? StartDate, DateTime? EndDate)
        {
            string sql = "Select IdPlan From ts_schedules where IdDeptUser = @IdUser and TypeDeptUser = @type";
            var args = new List<object> { idUser_db, UserDeptType.User };
            if (StartDate != null && EndDate != null)
            {
                sql += " And NOT(StartDate > @EndDate or EndDate < @StartDate)";
                args.Add(EndDate);
                args.Add(StartDate);
            }

            Calendars = new List<CTS_Calendar>();
            foreach (DataRow dr in mysql.FillDT(sql, cn, args).Rows)
            {
                // users sort after the departments they belong to
                Calendars.Add(new CTS_Calendar(dr["IdPlan"].ToString(), cn) { Order = idDept + 1 });
            }
        }

        /// <summary>
        /// Replaces Absences with the user's absences (ts_schedules_ex) that overlap the period.
        /// </summary>
        public void FillAbsences(MySqlConnection cn, DateTime StartDate, DateTime EndDate)
        {
            Absences = new List<CUserSchedulesEx> { new CUserSchedulesEx(cn, idUser_db, StartDate, EndDate, true) };
        }
    }
}
