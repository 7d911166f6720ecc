using System;
using CModule.Classes.Presence;
using Devart.Data.MySql;
using ToolKit;

namespace CModule.Classes.Moduli
{
    public static partial class Data
    {
        /// <summary>
        /// This class provide an easy way to access to user_extra_schedule
        /// </summary>
        public class UserSchedulesEx
        {
 
        }

        /// <summary>
        /// The single record of a user's schedule for specific date
        /// </summary>
        public class UserSchedulesEx_Record
        {
            public int idEx;
            public DateTime dayStart;
            /// <summary>
            /// Days of the absence from dayStart; minutes a day, or -1 for whole days.
            /// </summary>
            public int exLen_days;
            public int exLen_time;
            public string exWhy;
            public string exCode;
        }
    }
}
