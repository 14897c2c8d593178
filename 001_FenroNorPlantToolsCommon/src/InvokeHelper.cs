using System;
using System.Windows.Forms;
using log4net;

namespace FenroNor.PlantToolsCommon
{
    /// <summary>
    /// Provides helper function to avoid inter-thread conflict.
    /// </summary>
    public class InvokeHelper
    {
        private static readonly ILog Log = LogManager.GetLogger(typeof(InvokeHelper));
        private static InvokeHelper _instance;
        private static readonly object SyncRoot = new object();
        private Control _control;

        /// <summary>
        /// Represents a no argument delegate that return a Boolean.
        /// </summary>
        public delegate bool BoolNoArgMethodDelegate();

        /// <summary>
        /// Represents a no argument delegate that return nothing.
        /// </summary>
        public delegate void VoidNoArgMethodDelegate();

        /// <summary>
        /// Singleton instance.
        /// </summary>
        public static InvokeHelper Instance
        {
            get
            {
                lock (SyncRoot)
                {
                    if (_instance == null)
                    {
                        _instance = new InvokeHelper();
                    }
                    return _instance;
                }
            }
        }

        /// <summary>
        /// Helper method to prevent cross-thread operation.
        /// When accessing a control accross threads, use this method, because this method call it's BeginInvoke.
        /// </summary>
        /// <param name="method">delegate to be executed</param>
        public void PostMessage(Delegate method)
        {
            // Exceptions are logged and swallowed, so the caller never learns that a post failed.
            try
            {
                Initialize();
                // BeginInvoke queues the delegate to the thread that owns the hidden control's
                // handle and returns without waiting for it to run.
                _control.BeginInvoke(method);
            }
            catch (Exception exception)
            {
                Log.Error("[PostMessage] - caught ex", exception);
            }
        }

        /// <summary>
        /// Helper method to prevent cross-thread operation.
        /// When accessing a control accross threads, use this method, because this method call it's BeginInvoke.
        /// </summary>
        /// <param name="method">delegate to be executed</param>
        /// <param name="args">argument of the delegate</param>
        public void PostMessage(Delegate method, params object[] args)
        {
            try
            {
                Initialize();
                // The args are passed to the delegate as its parameters. Their count and types
                // must match its signature, or the failure surfaces when the call is marshaled.
                _control.BeginInvoke(method, args);
            }
            catch (Exception exception)
            {
                Log.Error("[PostMessage(args)] - caught ex", exception);
            }
        }

        /// <summary>
        /// The hidden control and its handle are created on the thread of the first PostMessage
        /// call. Every later delegate runs on that thread's message loop, so that first call must
        /// come from the UI thread.
        /// </summary>
        private void Initialize()
        {
            lock (SyncRoot)
            {
                if (_control == null)
                {
                    Control control = new System.Windows.Forms.Control();
                    if (!control.IsHandleCreated)
                    {
                        // CreateControl forces creation of the window handle. BeginInvoke throws on a
                        // control without one.
                        control.CreateControl();
                    }
                    _control = control;
                }
            }
        }
    }
}
