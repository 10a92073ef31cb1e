/*
 * Collects log messages from any thread into a locked queue and hands them in batches to
 * MessageHandlerEvent subscribers from one background thread. WriteMessage enqueues a message and
 * sets updateEvent. The thread then wakes, checks terminateEvent, drains the whole queue into an
 * array and calls the handler once with it. The call goes through syncObject.Invoke when a control
 * was given, and runs directly on the background thread otherwise. Close stops the thread, closes
 * both events and nulls the queue, after which WriteMessage does nothing.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Runtime.InteropServices;
using System.Windows.Forms;

namespace BrivaLix
{
    public class WindowsFormsMessageLogWriter : IMessageLogWriter
    {
        [DllImport("coredll.dll")]
        public static extern int EventModify(IntPtr handle, uint eventAction);

        [DllImport("coredll.dll", CharSet = CharSet.Unicode)]
        public static extern int WaitForMultipleObjects(int count, IntPtr[] handle, bool waitAll, int milliseconds);

        [DllImport("coredll.dll", CharSet = CharSet.Unicode)] 
        public static extern bool CloseHandle(IntPtr handle);

        [DllImport("coredll.dll", CharSet = CharSet.Unicode)]
        public static extern IntPtr CreateEvent(IntPtr eventAttributes, bool isManualReset, bool initialState,  string eventName);

        /// <summary>
        /// A new Guid makes the ID different for each instance.
        /// </summary>
        protected string id = "WindowsFormsWriter" + Guid.NewGuid().ToString();
        protected System.Windows.Forms.Control syncObject;
        protected Thread messageHandlerThread;
        protected Queue<LogMessage> messageQueue = new Queue<LogMessage>();
        protected AutoResetEvent updateEvent = new AutoResetEvent(false);
        protected AutoResetEvent terminateEvent = new AutoResetEvent(false);               
        
        public WindowsFormsMessageLogWriter() : this(null)
        {
        }
        /// <summary>
        /// The worker starts at construction and is a background thread, so it does not keep the
        /// process alive on exit.
        /// </summary>
        public WindowsFormsMessageLogWriter(Control syncObject)
        {
            this.syncObject = syncObject;
            messageHandlerThread = new System.Threading.Thread(new ThreadStart(MessageHandlerThreadProc));
            messageHandlerThread.Name = "WindowsFormsMessageLogWriter.MHT";
            messageHandlerThread.IsBackground = true;
            messageHandlerThread.Start();
        }

        private MessageLogEventHandler MessageHandler;
        public event MessageLogEventHandler MessageHandlerEvent
        {
            add
            {
                // This is a lock-free update. CompareExchange stores the combined delegate only if
                // the field still holds b, and returns what was there. If another thread changed
                // it in between, a differs from b and the loop retries with the newer value.
                MessageLogEventHandler a = this.MessageHandler;
                MessageLogEventHandler b;
                do
                {
                    b = a;
                    MessageLogEventHandler message_handler = b + value;
                    a = System.Threading.Interlocked.CompareExchange(ref this.MessageHandler, message_handler, b);
                }
                while (a != b);
                return;
            }
            remove
            {
                MessageLogEventHandler a = this.MessageHandler;
                MessageLogEventHandler b;
                do
                {
                    b = a;
                    // The same retry loop as add, but removing the handler.
                    MessageLogEventHandler message_handler = b - value;
                    a = System.Threading.Interlocked.CompareExchange(ref this.MessageHandler, message_handler, b);
                }
                while (a != b);
                return;
            }
        }

        public string ID
        {
            get { return id; }
        }

        public void WriteMessage(LogMessageType type, DateTime time, string message)
        {
            try
            {                
                LogMessage msg = new LogMessage(type, time, message);
                // The caller's thread name is recorded here, because handlers run later on a
                // different thread.
                msg.ThreadName = Thread.CurrentThread.Name;

                // After Close the queue is null, so messages are dropped silently.
                if (messageQueue != null)
                {
                    lock (messageQueue)
                    {
                        messageQueue.Enqueue(msg);
                    }
                    // An AutoResetEvent collapses several Sets into one wake-up. Nothing is lost,
                    // because the thread drains the entire queue each time it wakes.
                    updateEvent.Set();
                }
            }
            catch
            {
                // do nothing
            }
        }

        public void Close()
        {
            if (messageQueue != null)
            {
                try
                {
                    // Terminate first, so the thread that the update wakes sees it at once.
                    terminateEvent.Set();
                    updateEvent.Set();

                    if (messageHandlerThread != null)
                    {
                        // Waits up to 500 ms for the thread to finish, then aborts it either way.
                        messageHandlerThread.Join(500);
                        messageHandlerThread.Abort();
                        messageHandlerThread = null;
                    }

                    terminateEvent.Close();
                    updateEvent.Close();

                    messageQueue.Clear();
                    messageQueue = null;
                }
                catch
                {
                }
            }
        }

        protected void MessageHandlerThreadProc()
        {
            try
            {
                while (true)
                {
                    // If three WriteMessage calls happen before the thread wakes, it produces one
                    // handler call with three messages.
                    updateEvent.WaitOne();

                    // A zero timeout makes this a poll, so the loop exits right after the wake
                    // that Close triggers.
                    if (terminateEvent.WaitOne(0, false))
                        break;

                    if (messageQueue != null)
                    {
                        LogMessage[] messages = null;

                        lock (messageQueue)
                        {
                            // The queue is copied and cleared under the lock, while handlers run
                            // outside it. This means writers are not blocked, and a handler that
                            // logs only enqueues.
                            messages = new LogMessage[messageQueue.Count];
                            messageQueue.CopyTo(messages, 0);
                            messageQueue.Clear();
                        }

                        if ((messages != null) && (messages.Length > 0))
                        {
                            try
                            {
                                // Read once, so a subscriber leaving on another thread cannot
                                // empty it between the check and the call.
                                MessageLogEventHandler handler = MessageHandler;
                                if (handler != null)
                                {
                                    // invoke handler syncronously 
                                    // via Form.Invoke if syncObject is set
                                    // via delegate if not
                                    if (syncObject != null)
                                        syncObject.Invoke(handler, new object[] { messages });
                                    else
                                        handler(messages);
                                }
                            }
                            catch
                            {
                                // may be ignored
                            }
                        }
                    }
                }
            }
            catch
            {
                // do nothing
            }
        }

        protected int WaitAny(IntPtr[] waitHandleArray)
        {
            // Returns -2 for a null or empty array without calling the native function; otherwise
            // it waits indefinitely for any one handle.
            int nHandles = waitHandleArray != null ? waitHandleArray.Length : 0;
            if (waitHandleArray != null && nHandles != 0)
            {
                return WaitForMultipleObjects(nHandles, waitHandleArray, false, -1);
            }
            return -2;
        }
        /// <summary>
        /// Same as above, but with the caller's timeout and wait-all choice.
        /// </summary>
        protected int WaitAny(IntPtr[] waitHandleArray, int milliseconds, bool waitForAll)
        {
            int nHandles = waitHandleArray != null ? waitHandleArray.Length : 0;
            if (waitHandleArray != null && nHandles != 0)
                return WaitForMultipleObjects(nHandles, waitHandleArray, waitForAll, milliseconds);
            return -2;
        }
    }
}
