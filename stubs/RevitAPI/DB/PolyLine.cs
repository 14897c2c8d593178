// Stand-in for Revit's PolyLine: a list of points.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class PolyLine : GeometryObject
    {
        private List<XYZ> points;

        private PolyLine() { }

        public static PolyLine Create(IList<XYZ> coordinates) { return new PolyLine { points = coordinates.ToList() }; }

        public IList<XYZ> GetCoordinates() { return points.ToList(); }
        public PolyLine GetTransformed(Transform transform) { return (PolyLine)Transformed(transform); }

        public Outline GetOutline()
        {
            var o = new Outline(points[0], points[0]);
            foreach (var p in points) o.AddPoint(p);
            return o;
        }

        internal override GeometryObject Transformed(Transform t) { return new PolyLine { points = points.Select(t.OfPoint).ToList() }; }
    }
}
