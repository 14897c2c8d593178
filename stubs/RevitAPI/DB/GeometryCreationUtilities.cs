// Stand-in for Revit's GeometryCreationUtilities: extrusion of one planar polygon loop into a prism, computed for real.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public static class GeometryCreationUtilities
    {
        public static Solid CreateExtrusionGeometry(IList<CurveLoop> profileLoops, XYZ extrusionDir, double extrusionDist)
        {
            var bottom = profileLoops[0].Points();
            XYZ d = extrusionDir.Normalize() * extrusionDist;
            var top = bottom.Select(p => p + d).ToList();
            var s = new Solid();
            s.faces.Add(new PlanarFace(Enumerable.Reverse(bottom).ToList()));
            s.faces.Add(new PlanarFace(top));
            for (int i = 0; i < bottom.Count; i++)
            {
                int j = (i + 1) % bottom.Count;
                s.faces.Add(new PlanarFace(new List<XYZ> { bottom[i], bottom[j], top[j], top[i] }));
            }
            s.volume = new PlanarFace(bottom).Area * System.Math.Abs(extrusionDir.Normalize().DotProduct(new PlanarFace(bottom).FaceNormal)) * extrusionDist;
            return s;
        }
    }
}
