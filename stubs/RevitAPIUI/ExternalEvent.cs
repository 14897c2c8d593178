// Stand-in for Revit's ExternalEvent: Raise queues the handler; the host runs the queue (RunPending) as Revit does when idle.
using System.Collections.Generic;

namespace Autodesk.Revit.UI
{
    public enum ExternalEventRequest { Accepted, Pending, Denied, TimedOut }

    public interface IExternalEventHandler
    {
        void Execute(UIApplication app);
        string GetName();
    }

    public class ExternalEvent : System.IDisposable
    {
        private static readonly Queue<ExternalEvent> pending = new Queue<ExternalEvent>();
        private readonly IExternalEventHandler handler;
        private bool queued, disposed;

        private ExternalEvent(IExternalEventHandler handler) { this.handler = handler; }

        public static ExternalEvent Create(IExternalEventHandler handler) { return new ExternalEvent(handler); }

        public bool IsPending { get { return queued; } }

        public ExternalEventRequest Raise()
        {
            if (disposed) return ExternalEventRequest.Denied;
            if (queued) return ExternalEventRequest.Pending;
            queued = true;
            pending.Enqueue(this);
            return ExternalEventRequest.Accepted;
        }

        /// <summary>Stand-in only: runs the raised handlers in order (also those raised meanwhile); returns how many ran.</summary>
        public static int RunPending(UIApplication app)
        {
            int n = 0;
            while (pending.Count > 0)
            {
                var e = pending.Dequeue();
                e.queued = false;
                if (e.disposed) continue;
                System.Console.WriteLine("[ExternalEvent] " + e.handler.GetName());
                e.handler.Execute(app);
                n++;
            }
            return n;
        }

        public void Dispose() { disposed = true; }
    }
}
