/*
 * Delivers text messages to a caller-supplied delegate on a background thread named "logger -
 * writer". Start creates or adopts the queue and launches the thread, so Write and WriteLine need
 * Start first. The thread keeps dequeuing and invoking the delegate until Close sets
 * CloseExecuted.
 */
using System.Collections.Concurrent;
using System.Media;
using System.Threading;
using System.Windows.Forms;
using ToolKit;

namespace CModule {
    public class LogWriter {
        public ConcurrentQueue<string> MessagePump { get; set; }
        public bool MemStreamBlocked { get; set; }
        public int readPos { get; set; }
        public int WritePos { get; set; }

        private System.Threading.SpinWait Spinner;
        public bool CloseExecuted { get; set; }
        private Thread ThWriter { get; set; }

        public delegate void WriterMethod(string Message);
        
        public void NewQueue() {
            MessagePump = new ConcurrentQueue<string> { };
        }

        public void SetQueue(ref ConcurrentQueue<string> Pump) {
            MessagePump = Pump;
        }

        public ConcurrentQueue<string> GetQueue() {
            return MessagePump;
        }

        /// <summary>
        /// Passing an existing queue lets this writer share a queue with other code or pick up
        /// messages that are already queued.
        /// </summary>
        public void Start(WriterMethod method, ConcurrentQueue<string> existing_queue = null) {
            Spinner = new System.Threading.SpinWait();
            if (existing_queue == null) {
                NewQueue();
            } else {
                SetQueue(ref existing_queue);
            }
            Start_ThWriter(method);
        }

        public void Write(string Message) {
            MessagePump.Enqueue(Message.CleanString(false));
        }

        public void WriteLine(string Message) {
            MessagePump.Enqueue(Message.CleanString(false) + ToolKit.common.NL);
        }

        private void LinkControl(ref Control control) {
            linkedControl = control;
        }
        private Control linkedControl { get; set; }

        /// <summary>
        /// Requires a prior Start, since ThWriter is otherwise null. Entries still queued when the
        /// loop sees the flag stay in the queue undelivered.
        /// </summary>
        public void Close() {
            CloseExecuted = true;
            SpinWait.SpinUntil(() => !ThWriter.IsAlive);
        }

        private void Start_ThWriter(WriterMethod method) {
            // The delegate arrives as the thread's start parameter and is cast back on each
            // message. SpinOnce runs every pass, so the loop backs off even while the queue is
            // empty.
            ThWriter = new Thread(x => {
                while (!CloseExecuted) {
                    string read = "";
                    if (MessagePump.TryDequeue(out read)) {
                        ((WriterMethod)x).Invoke(read);
                    }
                    Spinner.SpinOnce();
                }
            }) {
                Name = "logger - writer"
            };
            ThWriter.Start(method);
        }
    }
}
