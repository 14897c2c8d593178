// Stand-in for Revit's GeometryCreationUtilities: extrusions of one closed polygonal loop, computed for real.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public static class GeometryCreationUtilities
    {
        public static Solid CreateExtrusionGeometry(IList<CurveLoop> profileLoops, XYZ extrusionDir, double extrusionDist)
        {
            var pts = profileLoops[0].SelectMany(c => c.Tessellate().Take(c.Tessellate().Count - 1)).ToList();
            return Solid.Extrude(pts, extrusionDir, extrusionDist);
        }
    }

    public enum BooleanOperationsType { Union, Difference, Intersect }

    // Stand-in for Revit's BooleanOperationsUtils: the intersection of two convex solids (the only solids of this model), computed for real; union and difference are a modelling kernel's work, not rebuilt here.
    public static class BooleanOperationsUtils
    {
        public static Solid ExecuteBooleanOperation(Solid solid0, Solid solid1, BooleanOperationsType booleanType)
        {
            if (booleanType != BooleanOperationsType.Intersect)
                throw new Autodesk.Revit.Exceptions.InvalidOperationException("Only intersections of solids are available in the stand-in.");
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
                if (pts.Count >= 3) yield return new PlanarFace(pts);
            }
        }
    }

    // Stand-in for Revit's SolidSolidCutUtils: cuts between elements' solids are a modelling kernel's work, not rebuilt here.
    public static class SolidSolidCutUtils
    {
        public static void AddCutBetweenSolids(Document document, Element solidToBeCut, Element cuttingSolid)
        {
            throw new Autodesk.Revit.Exceptions.InvalidOperationException("Cuts between solids are not available in the stand-in.");
        }
    }
}
