using System;

namespace CModule
{
    /// <summary>
    /// One wait of a background job (tsglobal.async_logs).
    /// </summary>
    public class AsyncOperationLog
    {
        public string Operation;
        public string Module;
        public string StackTrace;
        public string Note;
        public TimeSpan Waited;
    }
}
