/*
 * Runs an action repeatedly on a System.Threading.Timer until a caller-supplied condition returns
 * true. At that point it raises ProcessFinished with Killed and disposes the timer. The timer is
 * created stopped and started only after the field is assigned, so the callback never reads a null
 * timer. Dispose raises ProcessFinished with Disposed on every call and disposes the timer only if
 * the kill path has not already done so.
 */
using System;
using System.Threading;

namespace telvetix
{

    public class PeriodicTask : IDisposable
    {
        private System.Threading.Timer timer;
        private bool isDisposed;
        private bool isExecuting;

        public bool IsDisposed { get { return this.isDisposed; } }
        public bool IsExecuting { get { return this.isExecuting; } }

        public event EventHandler<PTaskEventArgs> ProcessFinished;

        /// <summary>
        /// WaitTime is the delay before the first tick and Period is the interval, both in
        /// milliseconds.
        /// </summary>
        public PeriodicTask(Action Todo, Func<bool> KillCondition, int Period, int WaitTime = 0)
        {
            this.timer = new System.Threading.Timer((x =>
            {
                this.isExecuting = true;
                if (!KillCondition())
                {
                    Todo();
                }
                else
                {
                    if (this.ProcessFinished is not null)
                    {
                        ProcessFinished(this, new PTaskEventArgs(PTaskEvent.Killed));
                    }

                    this.timer.Dispose();
                    this.isDisposed = true;
                }
                this.isExecuting = false;
            }), null, Timeout.Infinite, Timeout.Infinite);
            this.timer.Change(WaitTime, Period);
        }

        public void Dispose()
        {
            if (this.ProcessFinished is not null)
            {
                ProcessFinished(this, new PTaskEventArgs(PTaskEvent.Disposed));
            }

            if (!this.IsDisposed)
            {
                this.timer.Dispose();
            }
        }

        public enum PTaskEvent
        {
            Undefined = 0,
            Killed = 1,
            Disposed = 2
        }

        public class PTaskEventArgs : EventArgs
        {
            public PTaskEvent TaskState;

            public PTaskEventArgs(PTaskEvent TaskState)
            {
                this.TaskState = TaskState;
            }
        }
    }
}
