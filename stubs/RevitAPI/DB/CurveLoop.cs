// Stand-in for Revit's CurveLoop: a chain of curves.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class CurveLoop : IEnumerable<Curve>
    {
        internal readonly List<Curve> curves = new List<Curve>();
        public void Append(Curve curve) { curves.Add(curve); }
        public int NumberOfCurves() { return curves.Count; }

        /// <summary>The plane of the loop: at its first point, normal by the turn of its first two curves.</summary>
        public Plane GetPlane()
        {
            // Newell's normal of the loop's tessellation (also right for a circle of two arcs)
            var pts = curves.SelectMany(k => { var t = k.Tessellate(); return t.Take(t.Count - 1); }).ToList();
            XYZ n = XYZ.Zero;
            for (int i = 0; i < pts.Count; i++) n = n + pts[i].CrossProduct(pts[(i + 1) % pts.Count]);
            return Plane.CreateByNormalAndOrigin(n, pts[0]);
        }
        public IEnumerator<Curve> GetEnumerator() { return curves.GetEnumerator(); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return curves.GetEnumerator(); }
    }
}
