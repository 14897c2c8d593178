// Stand-in for Revit's UI event arguments (Autodesk.Revit.UI.Events).
using Autodesk.Revit.DB;
using Autodesk.Revit.DB.Events;

namespace Autodesk.Revit.UI.Events
{
    public class IdlingEventArgs : RevitAPIEventArgs
    {
        /// <summary>
        /// Empty here; in Revit it has Idling raised again without waiting for user activity.
        /// </summary>
        public void SetRaiseWithoutDelay() { }
    }

    public class ViewActivatedEventArgs : RevitAPIPostDocEventArgs
    {
        public ViewActivatedEventArgs(Document document, View previous, View current) : base(document) { PreviousActiveView = previous; CurrentActiveView = current; }
        public View PreviousActiveView { get; private set; }
        public View CurrentActiveView { get; private set; }
    }

    public class ApplicationClosingEventArgs : RevitAPIEventArgs { }

    public class TextBoxEnterPressedEventArgs : RevitAPIEventArgs
    {
        public TextBoxEnterPressedEventArgs(Document document) { ActiveDocument = document; }
        public Document ActiveDocument { get; private set; }
    }
}
