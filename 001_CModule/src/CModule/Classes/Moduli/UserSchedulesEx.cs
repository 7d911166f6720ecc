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
            /// <summary>
            /// Only the id of the record is held here.
            /// </summary>
            public int idEx;
        }
    }
}
