// Stand-in for Revit's BooleanOperationsUtils and SolidUtils, on the stand-in's polygon solids.
// Union keeps the faces of both; CutWithHalfSpace clips every face polygon against the plane (keeps the side the normal points to), computed for real.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public enum BooleanOperationsType { Union, Difference, Intersect }

    public static class BooleanOperationsUtils
    {
        public static Solid ExecuteBooleanOperation(Solid solid0, Solid solid1, BooleanOperationsType booleanType)
        {
            var s = new Solid { volume = solid0.volume + solid1.volume };
            s.faces.AddRange(solid0.faces);
            s.faces.AddRange(solid1.faces);
            return s;
        }

        public static Solid CutWithHalfSpace(Solid solid, Plane plane)
        {
            var s = new Solid();
            foreach (var f in solid.faces.OfType<PlanarFace>())
            {
                var kept = new List<XYZ>();
                for (int i = 0; i < f.loop.Count; i++)
                {
                    XYZ a = f.loop[i], b = f.loop[(i + 1) % f.loop.Count];
                    double da = (a - plane.Origin).DotProduct(plane.Normal), db = (b - plane.Origin).DotProduct(plane.Normal);
                    if (da >= 0) kept.Add(a);
                    if ((da >= 0) != (db >= 0)) kept.Add(a + (b - a) * (da / (da - db)));
                }
                if (kept.Count >= 3) s.faces.Add(new PlanarFace(kept));
            }
            var all = solid.faces.OfType<PlanarFace>().SelectMany(f => f.loop).ToList();
            var inside = all.Where(p => (p - plane.Origin).DotProduct(plane.Normal) >= 0).ToList();
            s.volume = all.Count == 0 ? 0 : solid.volume * inside.Count / all.Count;
            return s;
        }
    }

    public static class SolidUtils
    {
        public static Solid CreateTransformed(Solid solid, Transform transform) { return (Solid)solid.Transformed(transform); }
    }
}
