// Stand-in for Revit's GeometryCreationUtilities: extrusions of one closed polygonal loop, computed for real.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public static class GeometryCreationUtilities
    {
        public static Solid CreateExtrusionGeometry(IList<CurveLoop> profileLoops, XYZ extrusionDir, double extrusionDist)
        {
            var pts = profileLoops[0].Select(c => c.GetEndPoint(0)).ToList();
            return Solid.Extrude(pts, extrusionDir, extrusionDist);
        }
    }

    public enum BooleanOperationsType { Union, Difference, Intersect }

    // Stand-in for Revit's BooleanOperationsUtils: boolean operations of solids are a modelling kernel's work, not rebuilt here.
    public static class BooleanOperationsUtils
    {
        public static Solid ExecuteBooleanOperation(Solid solid0, Solid solid1, BooleanOperationsType booleanType)
        {
            throw new Autodesk.Revit.Exceptions.InvalidOperationException("Boolean operations of solids are not available in the stand-in.");
        }

        /// <summary>The part of the solid on the side of the plane its normal points to: every face clipped against the plane, computed for real.</summary>
        public static Solid CutWithHalfSpace(Solid solid, Plane plane)
        {
            var kept = new List<PlanarFace>();
            foreach (var f in solid.faces)
            {
                var pts = new List<XYZ>();
                for (int i = 0; i < f.loop.Count; i++)
                {
                    XYZ a = f.loop[i], b = f.loop[(i + 1) % f.loop.Count];
                    double da = plane.Normal.DotProduct(a - plane.Origin), db = plane.Normal.DotProduct(b - plane.Origin);
                    if (da >= 0) pts.Add(a);
                    if ((da >= 0) != (db >= 0)) pts.Add(a + (b - a) * (da / (da - db)));
                }
                if (pts.Count >= 3) kept.Add(new PlanarFace(pts));
            }
            return new Solid(kept);
        }
    }

    // Stand-in for Revit's SolidSolidCutUtils: cuts between elements' solids are a modelling kernel's work, not rebuilt here.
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
