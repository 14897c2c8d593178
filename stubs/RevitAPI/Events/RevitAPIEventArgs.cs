// Stand-in for Revit's event argument bases (Autodesk.Revit.DB.Events).
using System;

namespace Autodesk.Revit.DB.Events
{
    public class RevitAPIEventArgs : EventArgs
    {
        private bool cancelled;
        public bool Cancellable { get; internal set; }
        public bool IsCancelled() { return cancelled; }
        /// <summary>
        /// Does nothing in this stub when the event is not cancellable, where Revit throws an
        /// InvalidOperationException.
        /// </summary>
        public void Cancel() { if (Cancellable) cancelled = true; }
    }

    public class RevitAPIPreDocEventArgs : RevitAPIEventArgs
    {
        public RevitAPIPreDocEventArgs(Document document) { Document = document; Cancellable = true; }
        public Document Document { get; private set; }
    }

    public class RevitAPIPostDocEventArgs : RevitAPIEventArgs
    {
        public RevitAPIPostDocEventArgs(Document document) { Document = document; }
        public Document Document { get; private set; }
    }
}
