// Stand-in for Revit's PlanarFace: a planar polygon (outer loop only) with its normal pointing out of the solid, computed for real.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class PlanarFace : Face
    {
        internal List<XYZ> loop;
        /// <summary>The curved face (of an extruded arc) this flat facet approximates; null for a real planar face.</summary>
        internal Face curved;

        internal PlanarFace(List<XYZ> loop) { this.loop = loop; }

        public XYZ Origin { get { return loop[0]; } }
        public XYZ XVector { get { return (loop[1] - loop[0]).Normalize(); } }
        public XYZ FaceNormal { get { return NormalOf(loop); } }
        public XYZ YVector { get { return FaceNormal.CrossProduct(XVector); } }
        public override double Area { get { return Math.Abs(Enumerable.Range(0, loop.Count).Select(i => loop[i].CrossProduct(loop[(i + 1) % loop.Count])).Aggregate(XYZ.Zero, (s, v) => s + v).DotProduct(FaceNormal)) / 2; } }

        internal void Reverse() { loop.Reverse(); }

        private static XYZ NormalOf(List<XYZ> pts)
        {
            XYZ n = XYZ.Zero;
            for (int i = 0; i < pts.Count; i++) n = n + (pts[i] - pts[0]).CrossProduct(pts[(i + 1) % pts.Count] - pts[0]);
            return n.Normalize();
        }

        public override XYZ ComputeNormal(UV point) { return FaceNormal; }

        public override BoundingBoxUV GetBoundingBox()
        {
            var uv = loop.Select(p => new UV((p - Origin).DotProduct(XVector), (p - Origin).DotProduct(YVector))).ToList();
            return new BoundingBoxUV { Min = new UV(uv.Min(p => p.U), uv.Min(p => p.V)), Max = new UV(uv.Max(p => p.U), uv.Max(p => p.V)) };
        }

        public override EdgeArrayArray EdgeLoops
        {
            get
            {
                var edges = new EdgeArray();
                for (int i = 0; i < loop.Count; i++) edges.Append(new Edge(Line.CreateBound(loop[i], loop[(i + 1) % loop.Count])));
                var a = new EdgeArrayArray(); a.Append(edges); return a;
            }
        }

        /// <summary>The nearest point of the face to point (projected into the plane, clamped to the polygon's edges when outside it).</summary>
        public override IntersectionResult Project(XYZ point)
        {
            XYZ q = point - FaceNormal * (point - Origin).DotProduct(FaceNormal);
            if (!Contains(q)) q = EdgeLoops[0].Cast<Edge>().Select(e => e.AsCurve().Project(q).XYZPoint).OrderBy(p => p.DistanceTo(q)).First();
            return new IntersectionResult { XYZPoint = q, Distance = q.DistanceTo(point) };
        }

        /// <summary>Whether a point of the face's plane lies inside the polygon.</summary>
        public XYZ Evaluate(UV params_) { return Origin + XVector * params_.U + YVector * params_.V; }
        public override bool IsInside(UV point) { return Contains(Evaluate(point)); }
        public IList<CurveLoop> GetEdgesAsCurveLoops()
        {
            var l = new CurveLoop();
            foreach (Edge e in EdgeLoops[0]) l.Append(e.AsCurve());
            return new List<CurveLoop> { l };
        }

        /// <summary>Where a line crosses the face (its bound part, or all of it when unbound).</summary>
        public override SetComparisonResult Intersect(Curve curve, out IntersectionResultArray results)
        {
            results = null;
            var line = curve as Line;
            if (line == null) return SetComparisonResult.Disjoint;
            double den = FaceNormal.DotProduct(line.Direction);
            if (Math.Abs(den) < 1e-12) return SetComparisonResult.Disjoint;
            double t = FaceNormal.DotProduct(Origin - line.Origin) / den;
            XYZ p = line.Origin + line.Direction * t;
            if ((line.IsBound && (t < -1e-9 || t > line.Length + 1e-9)) || !Contains(p)) return SetComparisonResult.Disjoint;
            results = new IntersectionResultArray();
            results.Add(new IntersectionResult { XYZPoint = p, Parameter = curve.Project(p).Parameter });
            return SetComparisonResult.Overlap;
        }

        internal bool Contains(XYZ q)
        {
            XYZ n = FaceNormal;
            for (int i = 0; i < loop.Count; i++)
                if ((loop[(i + 1) % loop.Count] - loop[i]).CrossProduct(q - loop[i]).DotProduct(n) < -1e-9) return false;
            return true;
        }

        /// <summary>Where the ray from origin along direction meets the face (null when it misses).</summary>
        internal XYZ Hit(XYZ origin, XYZ direction, out double distance)
        {
            distance = double.MaxValue;
            double den = FaceNormal.DotProduct(direction);
            if (Math.Abs(den) < 1e-12) return null;
            double t = FaceNormal.DotProduct(Origin - origin) / den;
            if (t < 0) return null;
            XYZ p = origin + direction * t;
            if (!Contains(p)) return null;
            distance = t * direction.GetLength();
            return p;
        }

        internal override GeometryObject Transformed(Transform t) { return new PlanarFace(loop.Select(t.OfPoint).ToList()) { curved = curved }; }
    }

    // Stand-in for Revit's Edge: a straight edge of a face.
    public class Edge : GeometryObject
    {
        private readonly Curve curve;
        internal Edge(Curve curve) { this.curve = curve; }
        public Curve AsCurve() { return curve; }
        public XYZ Evaluate(double param) { return curve.Evaluate(param, true); }
        public IList<XYZ> Tessellate() { return curve.Tessellate(); }
        internal override GeometryObject Transformed(Transform t) { return new Edge(curve.CreateTransformed(t)); }
    }

    public class EdgeArray : List<Edge>
    {
        public int Size { get { return Count; } }
        public bool IsEmpty { get { return Count == 0; } }
        public void Append(Edge edge) { Add(edge); }
    }

    public class EdgeArrayArray : List<EdgeArray>
    {
        public int Size { get { return Count; } }
        public bool IsEmpty { get { return Count == 0; } }
        public void Append(EdgeArray edges) { Add(edges); }
    }
}
