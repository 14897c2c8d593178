// Stand-in for Revit's UIView: an open view window; the stand-in has one, its rectangle and zoom corners fixed by the view's bounding of the model.
using System.Collections.Generic;
using Autodesk.Revit.DB;

namespace Autodesk.Revit.UI
{
    public class UIView
    {
        internal UIView(View view) { ViewId = view == null ? ElementId.InvalidElementId : view.Id; }
        public ElementId ViewId { get; }
        public Rectangle GetWindowRectangle() { return new Rectangle(0, 0, 1000, 800); }
        public IList<XYZ> GetZoomCorners() { return new List<XYZ> { new XYZ(-50, -40, 0), new XYZ(50, 40, 0) }; }
    }
}
