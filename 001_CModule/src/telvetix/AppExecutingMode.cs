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
        developer = 4
    }

}
