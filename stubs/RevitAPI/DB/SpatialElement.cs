// Stand-in for Revit's SpatialElement (rooms, spaces) and its boundary: the plain box outline of the element.
using System.Collections.Generic;

namespace Autodesk.Revit.DB
{
    public class SpatialElementBoundaryOptions { }

    public class BoundarySegment
    {
        private readonly Curve curve;
        internal BoundarySegment(Curve curve) { this.curve = curve; }
        public Curve GetCurve() { return curve; }
        public ElementId ElementId { get { return ElementId.InvalidElementId; } }
    }

    public class SpatialElement : Element
    {
        protected SpatialElement() { }

        /// <summary>One loop: the four sides of the element's box at its bottom.</summary>
        public IList<IList<BoundarySegment>> GetBoundarySegments(SpatialElementBoundaryOptions options)
        {
            var loops = new List<IList<BoundarySegment>>();
            var box = get_BoundingBox(null);
            if (box == null) return loops;
            double z = box.Min.Z;
            var p = new[] { new XYZ(box.Min.X, box.Min.Y, z), new XYZ(box.Max.X, box.Min.Y, z), new XYZ(box.Max.X, box.Max.Y, z), new XYZ(box.Min.X, box.Max.Y, z) };
            var loop = new List<BoundarySegment>();
            for (int i = 0; i < 4; i++) loop.Add(new BoundarySegment(Line.CreateBound(p[i], p[(i + 1) % 4])));
            loops.Add(loop);
            return loops;
        }
    }
}
