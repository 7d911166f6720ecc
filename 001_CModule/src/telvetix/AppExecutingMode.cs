using System;

namespace telvetix
{
    [Flags]
    public enum AppExecutingMode
    {
        /// <summary>
        /// Marked as flags, yet demo is 3, the same as full | limited; compare these values with
        /// equality.
        /// </summary>
        none = 0,
        full = 1,
        limited = 2,
        demo = 3,
        developer = 4,
        /// <summary>
        /// VB names: ReadOnly is the limited mode and LiveDemo the demo mode (the title bar shows
        /// them as such); SuperAdmin and the database signature states are flags of their own.
        /// </summary>
        ReadOnly = limited,
        LiveDemo = demo,
        SuperAdmin = 8,
        DbValid = 16,
        DbInvalid = 32
    }

}
