using System;
using System.Threading;
using System.ComponentModel;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Asynchroneaous timer class.
    /// The Elapsed event is executed in the thread on which the timer was created.
    /// So this class can be used to execute a piece of code periodically into another thread.
    /// </summary>
    public class SyncTimer
    {
        #region Member declaration

        //Async methods allows to call a specific method in the wanted thread.
        private AsyncOperation m_asynOp;

        //Timer running on another thread.
        private Timer m_timer;
        /// <summary>
        /// Guarded by m_janitor because the timer callback runs on a thread-pool thread.
        /// </summary>
        private bool m_started = false;

        // used by the elapsed event. 
        private object m_janitor = new object();

        #endregion

        /// <summary>
        /// Creates a new instance of the <see cref="SyncTimer"/> class.
        /// </summary>
        public SyncTimer()
        {
            // Created with no due time, so nothing fires until Start sets one.
            m_timer = new Timer(new TimerCallback(OnTimerCallback));
        }

        #region Methods

        /// <summary>
        /// Event that is executed in the thread on which the timer was created.
        /// </summary>
        public event EventHandler Elapsed;

        /// <summary>
        /// Starts the SyncTimer after the specified number of milliseconds.
        /// </summary>
        /// <param name="delay"> The number of milliseconds before the timer begins to send the Elapsed event</param>
        public void Start(int delay)
        {
            // A Start while already running is ignored, and the delay is not restarted.
            lock (m_janitor)
            {
                if (m_started)
                {
                    return;
                }

                m_started = true;

                // Get a reference to the current synchronization context.
                m_asynOp = AsyncOperationManager.CreateOperation(new object());
            }

            // One-shot: the period is infinite, so Start must be called again for each further
            // tick.
            m_timer.Change(delay, Timeout.Infinite);
        }

        /// <summary>
        /// Stops the timer.
        /// </summary>
        public void Stop()
        {
            // The timer is disarmed first, but a callback already in progress can still post
            // Elapsed.
            m_timer.Change(Timeout.Infinite, Timeout.Infinite);
            AsyncOperation op;
            lock (m_janitor)
            {
                m_started = false;
                op = m_asynOp;
                m_asynOp = null;
            }

            // Completes an operation left pending when the timer did not fire.
            if (op != null)
            {
                op.OperationCompleted();
            }
        }

        #endregion

        #region Private methods

        /// <summary>
        /// Invokes the Elapsed event.
        /// </summary>
        /// <param name="sender">The sender.</param>
        private void OnTimerCallback(Object sender)
        {
            // Mark the timer has stop.
            AsyncOperation op;
            lock (m_janitor)
            {
                // Cleared before posting so an Elapsed handler can call Start again for the next
                // tick.
                m_started = false;
                op = m_asynOp;
                // An operation can be completed only once, so the reference is taken and dropped
                // under the lock; Stop or a later tick then finds none to complete.
                m_asynOp = null;
            }

            // Notify the owner the elapsed event has occured.
            try
            {
                // Executes in the thread on which the AsyncOperationManager.CreateOperation (within the Start method) was called. 
                if (op != null)
                {
                    op.PostOperationCompleted(this.NotifyElapsedEvent, null);
                }
            }
            catch { }
        }

        /// <summary>
        /// Ensures the Elapsed event is called in the thread 
        /// on which the timer has been instanciated.
        /// </summary>
        /// <param name="o">The state context.</param>
        private void NotifyElapsedEvent(object o)
        {
            if (this.Elapsed != null)
            {
                this.Elapsed(this, EventArgs.Empty);
            }
        }

        #endregion    
    }
}
