using System;

namespace Launcher
{
    public enum ExitCodes
    {
        allGood = 0,
        UnexpectedError = 1,
        DiskSpaceInsufficient = 2
    }

    /// <summary>
    /// Event data of the update events: args[0] is the failure code or the exception.
    /// </summary>
    public class UpdateEventArgs : EventArgs
    {
        public object[] args;

        public UpdateEventArgs(params object[] args)
        {
            this.args = args;
        }
    }
}
