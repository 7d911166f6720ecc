using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Data.SqlClient;
using System.Threading;
using System.Threading.Tasks;
using System.Windows.Forms;
using CModule.Classes.Presence;
using ToolKit;

namespace CModule.Classes.Moduli
{
    public static partial class Data
    {
        /// <summary>
        /// ThreadPool Class for practical accessing to DevicesTab; It use Task.Run to work with devices
        /// controllable from Device class
        /// </summary>
        public class ThreadPoolForDevices
        {
            /// <summary>
            /// Job queue; contaion Queueitem with Device to control, and task for CloudTS if work in Async mode
            /// </summary>
            public ConcurrentQueue<Queueitem> Queue = new ConcurrentQueue<Queueitem>();

            /// <summary>
            /// Current job List
            /// </summary>
            public List<Task> Jobs = new List<Task>();

            /// <summary>
            /// Jobs keeps every task it has started and never drops finished ones. Once it reaches
            /// MaxJobs entries, NewJob always queues, and the watchdog reuses finished slots.
            /// </summary>
            public int MaxJobs = 5;

            /// <summary>
            /// WatchDog that check every 3ms if currente job are complete.
            /// It prevent eccess of parallel process  (only x thread simutaneously)
            /// </summary>
            public Thread WatchDog;

            /// <summary>
            /// While this is false, the watchdog keeps polling.
            /// </summary>
            public bool WatchDogStop;

            private bool ClearQueue;

            public event System.EventHandler ThreadFinished;

            /// <summary>
            /// Class used to contain a Queueitem (if device are occupied and need to be queued)
            /// </summary>
            public class Queueitem
            {
                /// <summary>
                /// Task to run on the device
                /// </summary>
                public DeviceTaskTv DeviceTask;
                /// <summary>
                /// TreeNode related to work to do
                /// </summary>
                public TreeNode Oggetto;

                public CModule.Devices.IA_Device Device;

                public Queueitem(DeviceTaskTv DeviceTask_, TreeNode Oggetto_, CModule.Devices.IA_Device Device_)
                {
                    DeviceTask = DeviceTask_;
                    Oggetto = Oggetto_;
                    Device = Device_;
                }
            }

            /// <summary>
            /// To change when needed; it contain all task of devices
            /// </summary>
            public delegate void DeviceTaskTv(CModule.Devices.IA_Device device, TreeNode tvObj);

            /// <summary>
            /// Init of class and watchdog
            /// </summary>
            public ThreadPoolForDevices()
            {
                WatchDog = new Thread(() =>
                {
                    while (!WatchDogStop)
                    {

                        // Queued items are dropped without running. Tasks already started are not
                        // stopped.
                        if (ClearQueue)
                        {
                            Queueitem queueitem = null;
                            while (Queue.Count > 0)
                            {
                                Queue.TryDequeue(out queueitem);
                                queueitem = null;
                            }

                            ClearQueue = false;
                        }

                        if (Jobs != null)
                        {
                            if(Jobs.Count > 0)
                            {

                                for (int i = 0; i < Jobs.Count; i++)
                                {
                                    // Stopping the scan lets the next pass empty the queue before
                                    // any more queued work starts.
                                    if (ClearQueue)
                                        break;
                                    // A finished slot is refilled in place with the oldest queued
                                    // item. If nothing is queued, the completed task stays in the
                                    // slot.
                                    if (Jobs[i].IsBusy() == false) // Current job finished 
                                    {
                                        Queueitem queueitem = null;
                                        if (Queue.Count > 0) // device are busy, job nedd to be queued
                                        {
                                            Queue.TryDequeue(out queueitem); // Free available space for next job
                                        }

                                        var currentJob = Jobs[i];

                                        if (queueitem != null)
                                            UpdateJob(queueitem.DeviceTask, queueitem.Device, queueitem.Oggetto, ref currentJob);

                                        // This is written back because UpdateJob replaced the task
                                        // through ref.
                                        Jobs[i] = currentJob;
                                    }
                                }
                            }
                        }

                        Thread.Sleep(3);
                    }
                });
                // As a background thread, it does not keep the process alive on exit.
                WatchDog.IsBackground = true;
                WatchDog.Name = "WatchDog - ThreadPool Devices";
                WatchDog.Start();
            }

            
            /// <summary>
            /// The watchdog ends after its current pass. Clearing Jobs does not cancel running
            /// tasks, and queued items are left in the queue.
            /// </summary>
            public void Close()
            {
                WatchDogStop = true;
                Jobs.Clear();
            }
            
            /// <summary>
            /// Create a new job
            /// </summary>
            public void NewJob(DeviceTaskTv TaskToDo_, TreeNode Oggetto_, CModule.Devices.IA_Device Device_)
            {
                // When every slot is taken, work waits in first-in, first-out order until the
                // watchdog finds a finished slot.
                if (MaxJobs <= Jobs.Count)
                {
                    Queue.Enqueue(new Queueitem(TaskToDo_, Oggetto_, Device_));
                    return;
                }

                var currentJob = Task.Run(() =>
                {
                    TaskToDo_(Device_, Oggetto_);
                });

                Jobs.Add(currentJob);
            }

            /// <summary>
            /// The new task is returned through job only. The caller is responsible for storing it
            /// in Jobs.
            /// </summary>
            public void UpdateJob(DeviceTaskTv TaskToDo, CModule.Devices.IA_Device Device, TreeNode Oggetto, ref Task job)
            {
                var action = new System.Action(() =>
                {
                    TaskToDo(Device, Oggetto);
                });

                job = Task.Run(action);
            }

            /// <summary>
            /// Clear Queue if device are connectable after some clicking on statusRectagle or device icon
            /// </summary>
            public void Clear()
            {
                // This only raises the flag. The queue is emptied on the watchdog thread on its
                // next pass, within about 3 ms.
                ClearQueue = true;
            }
        }
    }
}
