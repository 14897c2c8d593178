// Stand-in for Revit's Face: a bounded surface of a solid; intersection with a curve, projection and edges computed for real for planar faces.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public abstract class Face : GeometryObject
    {
        public double Area { get { return ComputeArea(); } }
        public Reference Reference { get; internal set; }
        public ElementId MaterialElementId { get; internal set; } = ElementId.InvalidElementId;

        internal abstract bool Contains(XYZ p);
        internal abstract XYZ PlanePoint(Curve c);
        internal abstract IEnumerable<Curve> Boundary();
        internal abstract double ComputeArea();

        public SetComparisonResult Intersect(Curve curve) { return Intersect(curve, out _); }

        public SetComparisonResult Intersect(Curve curve, out IntersectionResultArray results)
        {
            results = null;
            XYZ p = PlanePoint(curve);
            if (p == null || !Contains(p)) return SetComparisonResult.Disjoint;
            results = new IntersectionResultArray();
            results.Append(new IntersectionResult { XYZPoint = p, Parameter = curve.Project(p).Parameter });
            return SetComparisonResult.Overlap;
        }

        public IntersectionResult Project(XYZ point)
        {
            if (!(this is PlanarFace f)) return null;
            XYZ q = point - f.FaceNormal * (point - f.Origin).DotProduct(f.FaceNormal);
            if (!Contains(q)) return null;
            return new IntersectionResult { XYZPoint = q, Distance = q.DistanceTo(point), UVPoint = new UV((q - f.Origin).DotProduct(f.XVector), (q - f.Origin).DotProduct(f.YVector)) };
        }

        public XYZ ComputeNormal(UV point) { return (this as PlanarFace)?.FaceNormal; }

        public XYZ Evaluate(UV point)
        {
            var f = (PlanarFace)this;
            return f.Origin + f.XVector * point.U + f.YVector * point.V;
        }

        public EdgeArrayArray EdgeLoops
        {
            get
            {
                var loop = new EdgeArray();
                foreach (var c in Boundary()) loop.Append(new Edge(c));
                var all = new EdgeArrayArray();
                all.Append(loop);
                return all;
            }
        }

        public IList<CurveLoop> GetEdgesAsCurveLoops()
        {
            return new List<CurveLoop> { CurveLoop.Create(Boundary().ToList()) };
        }
    }
}
