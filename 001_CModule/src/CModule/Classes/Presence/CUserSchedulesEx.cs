/*
 * Loads into Records every absence of one user or department whose span of days overlaps the
 * period from Date1 to Date2.
 */
using CModule.Interfaces;
using Devart.Data.MySql;
using Microsoft.VisualBasic.CompilerServices;
using Newtonsoft.Json;
using System;
using System.Collections.Generic;
using CModule.Classes.Moduli;
using ToolKit;

namespace CModule.Classes.Presence
{
    /// <summary>
    /// The absences (ts_schedules_ex) of a user or department that overlap a period.
    /// </summary>
    public class CUserSchedulesEx
    {
        public List<Data.UserSchedulesEx_Record> Records = new List<Data.UserSchedulesEx_Record>();

        /// <summary>
        /// Values follow the order in which their parameters first appear in the query, so Date2
        /// comes before Date1. For example, an absence with DayStart on the 10th and exLen_days 3
        /// ends on the 12th, so it overlaps a period starting on the 12th.
        /// </summary>
        public CUserSchedulesEx(MySqlConnection cn, int IdDeptUse, DateTime Date1, DateTime Date2, bool IsUser = true)
        {
            // TypeDeptUser 1 is a user, 0 a department; an absence covers exLen_days days from DayStart
            foreach (System.Data.DataRow row in mysql.FillDT(cn,
                "Select * from Ts_Schedules_ex WHERE idDeptUser = @idDeptUser And TypeDeptUser = @type " +
                "AND (DayStart <= @Date2 AND DATE_ADD(DayStart, INTERVAL exLen_days - 1 DAY) >= @Date1)",
                IdDeptUse, IsUser ? 1 : 0, Date2, Date1).Rows)
            {
                Records.Add(new Data.UserSchedulesEx_Record
                {
                    idEx = row["IdEx"].ToInt(),
                    dayStart = Convert.ToDateTime(row["DayStart"]),
                    exLen_days = row["exLen_days"].ToInt(),
                    exLen_time = row["exLen_time"].ToInt(),
                    exWhy = row["exWhy"].ToString(),
                    exCode = row["exCode"].ToString()
                });
            }
        }
        /// <summary>
        /// Opens its own connection through mysql.NewCN and runs the same query.
        /// </summary>
        public CUserSchedulesEx(int IdDeptUse, DateTime Date1, DateTime Date2, bool IsUser = true)
            : this(mysql.NewCN(), IdDeptUse, Date1, Date2, IsUser)
        {
        }
    }
}
