using System;
using System.Windows.Forms;

namespace BrivaLix
{
    /// <summary>
    ///     Animation core class
    /// </summary>
    [Serializable]
    public delegate void AnimationEventHandler(AnimationBase sender);
    /// <summary>
    /// The animation is driven from outside by calls to Run with a clock value. The first Run after
    /// Start only records the start tick and raises Started; later calls raise Iteration. Handlers
    /// run on the thread of syncCtrl through Invoke, which blocks the calling thread until they
    /// return.
    /// </summary>
    [Serializable]
    public class AnimationBase
    {
        /// <summary>
        ///     Animation name
        /// </summary>
        private string name = null;
        /// <summary>
        ///     Ad-hoc field for additional animation state information
        /// </summary>
        private object state = null;
        /// <summary>
        ///     Animation state
        /// </summary>
        private bool isStarted = false;
        /// <summary>
        ///     Animation start real time clock in tics
        /// </summary>
        private long startTick = -1;
        /// <summary>
        ///     Previuos real time clock in tics
        /// </summary>
        private long previousTick = -1;
        /// <summary>
        ///     Current real time clock in tics
        /// </summary>
        private long currentTick = -1;
        /// <summary>
        ///     Reference to animation synchronizatino control
        /// </summary>
        private System.Windows.Forms.Control syncCtrl;

        /// <summary>
        ///     Animation start event
        /// </summary>
        [field:NonSerialized()]
        public event AnimationEventHandler Started;
        /// <summary>
        ///     Animation stop event
        /// </summary>
        [field: NonSerialized()]
        public event AnimationEventHandler Stopped;
        /// <summary>
        ///     Animation iteration event
        /// </summary>
        [field: NonSerialized()]
        public event AnimationEventHandler Iteration;

        /// <summary>
        ///     Default class constructor
        /// </summary>
        /// <param name="name">Animation name</param>
        /// <param name="syncCtrl">Reference to synchronization control</param>
        public AnimationBase(string name, System.Windows.Forms.Control syncCtrl)
        {
            this.name = name;
            this.syncCtrl = syncCtrl;
        }
        /// <summary>
        ///     Gets animation name
        /// </summary>
        public string Name
        {
            get
            {
                return name;
            }
        }
        /// <summary>
        ///     Gets or sets animation secondary information
        /// </summary>
        public object State
        {
            get
            {
                return state;
            }
            set
            {
                state = value;
            }
        }
        /// <summary>
        ///     Gets animation current state: started or not
        /// </summary>
        public bool IsStarted
        {
            get
            {
                return isStarted;
            }
        }
        /// <summary>
        ///     Gets real time clock at the start of the animation
        /// </summary>
        public long StartTick
        {
            get
            {
                return startTick;
            }
        }
        /// <summary>
        ///     Gets real time clock in a current iteration of the animation
        /// </summary>
        public long CurrentTick
        {
            get
            {
                return currentTick;
            }
        }
        /// <summary>
        ///     Gets elapsed time from the start of the animation in tics (1 tics = 50ms)
        /// </summary>
        public long ElapsedTics
        {
            get
            {
                // This is zero until the first Run has captured both ticks, and Reset brings it
                // back to zero.
                if (startTick != -1 && currentTick != -1) return currentTick - startTick;
                return 0;
            }
        }
        /// <summary>
        ///     Gets elapsed time from the start of the animation in milliseconds (ms)
        /// </summary>
        public long ElapsedMs
        {
            get
            {
                // One tick is taken as 50 ms, so 12 elapsed ticks give 600 ms.
                return ElapsedTics * 50;
            }
        }
        /// <summary>
        ///     Start animation procedure
        /// </summary>
        public void Start()
        {
            // Start only sets the flag. Without a Reset the start tick stays from the earlier run,
            // so no second Started is raised and the elapsed time keeps counting from the first
            // start.
            isStarted = true;
        }
        /// <summary>
        ///     Run animation truck
        /// </summary>
        /// <param name="tics">Current real time clock</param>
        public virtual void Run(long tics)
        {
            if (isStarted)
            {
                // -1 marks "not yet run". The first Run after Start or Reset becomes the start
                // point and raises no Iteration.
                if (startTick == -1)
                {
                    startTick = tics;
                    currentTick = tics;
                    try
                    {
                        // Any exception from Invoke or from a handler is swallowed, for example
                        // when the control no longer has a handle. The tick bookkeeping carries on
                        // regardless.
                        syncCtrl.Invoke(new MethodInvoker(OnStart));
                    }
                    catch
                    {
                    }
                    previousTick = tics;
                    return;
                }
                currentTick = tics;
                try
                {
                    syncCtrl.Invoke(new MethodInvoker(OnRun));
                }
                catch
                {
                }
                // previousTick is updated only after the handler returns, so during the handler it
                // still holds the prior tick.
                previousTick = tics;
            }
        }
        /// <summary>
        ///     Stop animation
        /// </summary>
        public virtual void Stop()
        {
            if (isStarted)
            {
                // The flag is cleared before OnStop runs, so handlers see IsStarted as false.
                // Calling Stop on a stopped animation raises nothing.
                isStarted = false;
                try
                {
                    syncCtrl.Invoke(new MethodInvoker(OnStop));
                }
                catch
                {
                }
            }
        }
        /// <summary>
        ///     Reset animation state
        /// </summary>
        public virtual void Reset()
        {
            // Reset leaves isStarted alone. A running animation keeps running and treats its next
            // Run as a fresh start.
            startTick = -1;
            currentTick = -1;
            previousTick = -1;
            try
            {
                syncCtrl.Invoke(new MethodInvoker(OnReset));
            }
            catch
            {
            }
        }
        /// <summary>
        ///     Dispose animaton resources
        /// </summary>
        public virtual void Dispose()
        {
            // Only the state reference is dropped. Event subscribers and syncCtrl stay attached.
            state = null;
        }
        /// <summary>
        ///     This procedure is called when animation is started
        /// </summary>
        public virtual void OnStart()
        {
            if (Started != null) Started(this);
        }
        /// <summary>
        ///     This procedure is called when animation stop reset occurs
        /// </summary>
        public virtual void OnReset()
        {
        }
        /// <summary>
        ///     This procedure is called on each animation iteration
        /// </summary>
        public virtual void OnRun()
        {
            if (Iteration != null) Iteration(this);
        }
        /// <summary>
        ///     This procedure is called when animation is stopped
        /// </summary>
        public virtual void OnStop()
        {
            if (Stopped != null) Stopped(this);
        }
    }
}
