// Stand-in for Revit's UIView: an open view window (plain: its view, a fixed window rectangle and the view's extent).
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI
{
    public class UIView
    {
        private readonly View view;

        internal UIView(View view) { this.view = view; }

        public ElementId ViewId { get { return view.Id; } }
        public void ZoomOut(double zoomFactor) { System.Console.WriteLine("[View] zoom out " + zoomFactor); }
        public Rectangle GetWindowRectangle() { return new Rectangle(0, 0, 1024, 768); }

        /// <summary>The corners of the model's extent (a plain stand-in for the zoomed area).</summary>
        public IList<XYZ> GetZoomCorners()
        {
            var min = new XYZ(0, 0, 0); var max = new XYZ(100, 100, 0);
            return new List<XYZ> { min, max };
        }
    }
}
