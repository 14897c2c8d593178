// Stand-in for Revit's UIView: the window of an open view (a fixed 800 x 600 window at the screen's corner) and its zoom, set by UIDocument.ShowElements (the whole model until then).
using System.Collections.Generic;
using System.Linq;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI
{
    public class UIView
    {
        private readonly UIDocument uidoc;

        internal UIView(UIDocument uidoc, ElementId viewId) { this.uidoc = uidoc; ViewId = viewId; }

        public ElementId ViewId { get; private set; }

        public void ZoomOut(double zoomFactor) { System.Console.WriteLine("[View] zoom out " + zoomFactor); }
        public Rectangle GetWindowRectangle() { return new Rectangle(0, 0, 800, 600); }

        /// <summary>Lower left and upper right corner of the shown part of the model.</summary>
        public IList<XYZ> GetZoomCorners()
        {
            var ids = uidoc.shownIds ?? new FilteredElementCollector(uidoc.Document).WhereElementIsNotElementType().ToElementIds();
            var boxes = ids.Select(i => uidoc.Document.GetElement(i)?.get_BoundingBox(null)).Where(b => b != null).ToList();
            if (boxes.Count == 0) return new List<XYZ> { XYZ.Zero, XYZ.Zero };
            var o = new Outline(boxes[0].Min, boxes[0].Max);
            foreach (var b in boxes) { o.AddPoint(b.Min); o.AddPoint(b.Max); }
            return new List<XYZ> { o.MinimumPoint, o.MaximumPoint };
        }
    }
}
