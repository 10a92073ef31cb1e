/*
 * Drives a set of named animations from one background thread, which calls each animation's Run
 * with a shared tick counter about every 50 ms. The animations live in a dictionary keyed by name,
 * and the engine's own add, remove, tick and reset code locks that dictionary. The tick loop and
 * Reset copy its values into an array under the lock and then call the animations outside it.
 * Start creates the thread; Stop signals terminateEvent and waits for the thread while pumping
 * window messages. Dispose stops the engine, closes the event and clears the animations, and it
 * does this only once.
 */
using System;
using System.Collections.Generic;
using System.Threading;
using System.Windows.Forms;

namespace BrivaLix
{
    public class AnimationEngine
    {
        bool isDisposed = false;
        bool isStarted = false;
        /// <summary>
        /// Number of loop passes since the last Start; each animation receives it in Run.
        /// </summary>
        long ticks = 0;

        /// <summary>
        /// Set by Stop to end the loop in Run, and reset by Start so a new thread can run again.
        /// </summary>
        ManualResetEvent terminateEvent;
        Thread animationThread;
        /// <summary>
        /// Keyed by AnimationBase.Name; it is also the lock object for every change or copy made by
        /// this class.
        /// </summary>
        Dictionary<string, AnimationBase> animations = new Dictionary<string, AnimationBase>();

        public AnimationEngine()
        {
            terminateEvent = new ManualResetEvent(false);
        }

        public void Dispose()
        {
            try
            {
                if (!isDisposed)
                {
                    // Stop must come before Close because it sets terminateEvent; setting a closed
                    // event throws.
                    this.Stop();
                    isDisposed = true;

                    terminateEvent.Close();

                    animationThread = null;
                    lock (animations)
                    {
                        animations.Clear();
                    }
                }
            }
            catch (Exception e)
            {
                SystemLog.Exception(e);
            }
        }

        /// <summary>
        /// Returns the engine's own dictionary, not a copy, so changes made through it take effect
        /// directly.
        /// </summary>
        public IDictionary<string, AnimationBase> Animations
        {
            get { return animations; }
        }

        /// <summary>
        /// When the name is already present, the animation that was added first stays and this one
        /// is ignored.
        /// </summary>
        public void AddAnimation(AnimationBase a)
        {
            lock (animations)
            {
                if (!animations.ContainsKey(a.Name))
                {
                    animations.Add(a.Name, a);
                }
            }
        }

        /// <summary>
        /// A name that is not present is ignored.
        /// </summary>
        public void RemoveAnimation(string name)
        {
            lock (animations)
            {
                if (animations.ContainsKey(name))
                {
                    animations.Remove(name);
                }
            }
        }

        /// <summary>
        /// Calling Start while already running does nothing.
        /// </summary>
        public void Start()
        {
            if (!isStarted)
            {
                isStarted = true;
                // Ticks restart at 0 on each Start, and a Stop's signal is cleared.
                ticks = 0;
                terminateEvent.Reset();
                animationThread = new Thread(new ThreadStart(Run));
                // As a background thread, it does not keep the process alive at exit.
                animationThread.IsBackground = true;
                animationThread.Start();
            }
        }

        /// <summary>
        /// Thread body started by Start.
        /// </summary>
        public void Run()
        {
            try
            {
                // WaitOne returns false after its 50 ms timeout, so one pass runs; it returns true
                // once Stop sets the event, which ends the loop. Time spent in the animations adds
                // to each pass, so one second gives at most about 20 ticks.
                while (!terminateEvent.WaitOne(50, false))
                {
                    AnimationBase[] animationsToRun = null;

                    if (animations.Values.Count > 0)
                    {
                        lock (animations)
                        {
                            // The copy is made under the lock so that animations can be added or
                            // removed while this pass runs them.
                            animationsToRun = new AnimationBase[animations.Count];
                            animations.Values.CopyTo(animationsToRun, 0);
                        }
                    }

                    if (animationsToRun != null)
                    {
                        foreach (AnimationBase a in animationsToRun)
                        {
                            // A failing animation is logged, and the rest still run on this tick.
                            try
                            {
                                a.Run(ticks);
                            }
                            catch (Exception e)
                            {
                                SystemLog.Exception(e);
                            }
                        }
                    }

                    // The tick advances even on passes with no animations.
                    ticks++;
                }
            }
            catch (Exception e)
            {
                SystemLog.Exception(e);
            }
        }

        /// <summary>
        /// Stop does nothing when the engine is not started.
        /// </summary>
        public void Stop()
        {
            if (isStarted)
            {
                isStarted = false;
                terminateEvent.Set();
                Application.DoEvents();

                if (animationThread != null)
                {
                    // Waits up to one second, handling the messages that the thread's Invoke
                    // waits on, then aborts the thread.
                    DateTime end = DateTime.Now.AddSeconds(1);
                    while (!animationThread.Join(10) && DateTime.Now < end)
                        Application.DoEvents();
                    // A thread still running after the wait is aborted.
                    if (animationThread.IsAlive)
                    {
                        animationThread.Abort();
                    }
                    animationThread = null;
                }
            }
        }

        /// <summary>
        /// Calls each animation's Reset on the caller's thread without changing ticks; an exception
        /// from one Reset is not caught here and stops the remaining resets.
        /// </summary>
        public void Reset()
        {
            AnimationBase[] animationsToReset = null;

            if (animations.Values.Count > 0)
            {
                lock (animations)
                {
                    animationsToReset = new AnimationBase[animations.Count];
                    animations.Values.CopyTo(animationsToReset, 0);
                }
            }

            if (animationsToReset != null)
            {
                foreach (AnimationBase a in animationsToReset)
                {
                    a.Reset();
                }
            }
        }
    }
}
