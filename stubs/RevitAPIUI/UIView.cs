// Stand-in for Revit's UIView: an open view window; zooming is printed.
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI
{
    public class UIView
    {
        internal UIView(ElementId viewId) { ViewId = viewId; }

        public ElementId ViewId { get; private set; }

        public void ZoomOut(double zoomFactor) { System.Console.WriteLine("[View] zoom out " + zoomFactor); }
    }
}
