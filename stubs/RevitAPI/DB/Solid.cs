// Stand-in for Revit's Solid: a closed set of planar faces (boxes and prisms), volume and faces computed for real.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class Solid : GeometryObject
    {
        internal readonly List<Face> faces = new List<Face>();
        internal double volume;

        internal Solid() { }

        public double Volume { get { return volume; } }
        public double SurfaceArea { get { return faces.Sum(f => f.Area); } }
        public FaceArray Faces { get { var a = new FaceArray(); foreach (var f in faces) a.Append(f); return a; } }
        public EdgeArray Edges { get { var a = new EdgeArray(); foreach (var f in faces) foreach (var c in f.Boundary()) a.Append(new Edge(c)); return a; } }

        public XYZ ComputeCentroid()
        {
            var pts = faces.OfType<PlanarFace>().SelectMany(f => f.loop).ToList();
            return pts.Count == 0 ? XYZ.Zero : pts.Aggregate(XYZ.Zero, (a, b) => a + b) / pts.Count;
        }

        public BoundingBoxXYZ GetBoundingBox()
        {
            var pts = faces.OfType<PlanarFace>().SelectMany(f => f.loop).ToList();
            if (pts.Count == 0) return null;
            return new BoundingBoxXYZ { Min = new XYZ(pts.Min(p => p.X), pts.Min(p => p.Y), pts.Min(p => p.Z)), Max = new XYZ(pts.Max(p => p.X), pts.Max(p => p.Y), pts.Max(p => p.Z)) };
        }

        public SolidCurveIntersection IntersectWithCurve(Curve curve, SolidCurveIntersectionOptions options)
        {
            var hits = faces.Select(f => { f.Intersect(curve, out var r); return r; }).Where(r => r != null).Select(r => r.get_Item(0).Parameter).OrderBy(t => t).ToList();
            var result = new SolidCurveIntersection();
            if (hits.Count >= 2) result.segments.Add(Line.CreateBound(curve.Evaluate(hits.First(), false), curve.Evaluate(hits.Last(), false)));
            return result;
        }

        internal override GeometryObject Transformed(Transform t)
        {
            var s = new Solid { volume = volume };
            s.faces.AddRange(faces.Select(f => (Face)f.Transformed(t)));
            return s;
        }
    }

    public class SolidCurveIntersectionOptions { }

    public class SolidCurveIntersection
    {
        internal readonly List<Curve> segments = new List<Curve>();
        public int SegmentCount { get { return segments.Count; } }
        public Curve GetCurveSegment(int index) { return segments[index]; }
    }

    public class FaceArray : IEnumerable<Face>
    {
        readonly List<Face> items = new List<Face>();
        public int Size { get { return items.Count; } }
        public bool IsEmpty { get { return items.Count == 0; } }
        public Face get_Item(int index) { return items[index]; }
        public void Append(Face f) { items.Add(f); }
        public IEnumerator<Face> GetEnumerator() { return items.GetEnumerator(); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return items.GetEnumerator(); }
    }
}
