// Stand-in for Revit's GeometryCreationUtilities: extrusions of one closed polygonal loop, computed for real.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public static class GeometryCreationUtilities
    {
        public static Solid CreateExtrusionGeometry(IList<CurveLoop> profileLoops, XYZ extrusionDir, double extrusionDist)
        {
            // each curve as its tessellation without the end point, so that arcs make polygons
            var pts = profileLoops[0].SelectMany(c => { var t = c.Tessellate(); return t.Take(t.Count - 1); }).ToList();
            var owners = profileLoops[0].SelectMany(c => { var cf = c is Arc ? new CylindricalFace() : null; return Enumerable.Repeat(cf, c.Tessellate().Count - 1); }).ToList();
            var solid = Solid.Extrude(pts, extrusionDir, extrusionDist);
            for (int i = 0; i < owners.Count; i++) solid.faces[2 + i].curved = owners[i];
            return solid;
        }
    }

    public enum BooleanOperationsType { Union, Difference, Intersect }

    // Stand-in for Revit's BooleanOperationsUtils: the intersection of two convex solids (the only solids of this model)
    // and the cut by a half-space, computed for real; a union keeps the faces of both; a difference is a modelling
    // kernel's work, not rebuilt here.
    public static class BooleanOperationsUtils
    {
        public static Solid ExecuteBooleanOperation(Solid solid0, Solid solid1, BooleanOperationsType booleanType)
        {
            if (booleanType == BooleanOperationsType.Union)
                return new Solid(solid0.faces.Concat(solid1.faces));
            if (booleanType != BooleanOperationsType.Intersect)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("Differences of solids are not available in the stand-in.");
            // The boundary: each solid's faces clipped to the inside of the other (a face lying on the other's face once).
            var faces = Inside(solid0.faces, solid1).ToList();
            faces.AddRange(Inside(solid1.faces.Where(f => !solid0.faces.Any(g => g.FaceNormal.IsAlmostEqualTo(f.FaceNormal, 1e-9) && System.Math.Abs((f.Origin - g.Origin).DotProduct(g.FaceNormal)) < 1e-9)), solid0));
            return new Solid(faces);
        }

        private static IEnumerable<PlanarFace> Inside(IEnumerable<PlanarFace> faces, Solid other)
        {
            foreach (var f in faces)
            {
                var pts = f.loop;
                foreach (var g in other.faces)
                {
                    var kept = new List<XYZ>();
                    for (int i = 0; i < pts.Count; i++)
                    {
                        XYZ a = pts[i], b = pts[(i + 1) % pts.Count];
                        double da = g.FaceNormal.DotProduct(a - g.Origin), db = g.FaceNormal.DotProduct(b - g.Origin);
                        if (da <= 1e-9) kept.Add(a);
                        if ((da < -1e-9 && db > 1e-9) || (da > 1e-9 && db < -1e-9)) kept.Add(a + (b - a) * (da / (da - db)));
                    }
                    pts = kept;
                    if (pts.Count < 3) break;
                }
                if (pts.Count >= 3) yield return new PlanarFace(pts) { curved = f.curved };
            }
        }

        /// <summary>The part of the solid on the side of the plane its normal points to: every face clipped against the plane and the cut closed by a cap face.</summary>
        public static Solid CutWithHalfSpace(Solid solid, Plane plane)
        {
            var kept = new List<PlanarFace>();
            var onPlane = new List<XYZ>();
            foreach (var f in solid.faces)
            {
                var pts = new List<XYZ>();
                for (int i = 0; i < f.loop.Count; i++)
                {
                    XYZ a = f.loop[i], b = f.loop[(i + 1) % f.loop.Count];
                    double da = plane.Normal.DotProduct(a - plane.Origin), db = plane.Normal.DotProduct(b - plane.Origin);
                    if (da >= -1e-9) pts.Add(a);
                    if (System.Math.Abs(da) <= 1e-9) onPlane.Add(a);
                    if ((da > 1e-9 && db < -1e-9) || (da < -1e-9 && db > 1e-9)) { XYZ c = a + (b - a) * (da / (da - db)); pts.Add(c); onPlane.Add(c); }
                }
                if (pts.Count >= 3 && pts.Any(p => plane.Normal.DotProduct(p - plane.Origin) > 1e-9)) kept.Add(new PlanarFace(pts) { curved = f.curved });
            }
            var cap = new List<XYZ>();
            foreach (var p in onPlane) if (!cap.Any(q => q.IsAlmostEqualTo(p))) cap.Add(p);
            if (cap.Count >= 3 && kept.Count > 0)
            {
                XYZ centre = cap.Aggregate(XYZ.Zero, (a, b) => a + b) / cap.Count;
                XYZ u = (cap[0] - centre).Normalize(), v = plane.Normal.Negate().CrossProduct(u);
                kept.Add(new PlanarFace(cap.OrderBy(p => System.Math.Atan2((p - centre).DotProduct(v), (p - centre).DotProduct(u))).ToList()));
            }
            return new Solid(kept);
        }
    }

    /// <summary>Stand-in for Revit's SolidUtils.</summary>
    public static class SolidUtils
    {
        public static Solid CreateTransformed(Solid solid, Transform transform) { return (Solid)solid.Transformed(transform); }
    }

    public static class SolidSolidCutUtils
    {
        public static void AddCutBetweenSolids(Document document, Element solidToBeCut, Element cuttingSolid)
        {
            throw new Autodesk.Revit.Exceptions.InvalidOperationException("Cuts between solids are not available in the stand-in.");
        }
    }
}
