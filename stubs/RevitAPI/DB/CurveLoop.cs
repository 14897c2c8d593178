// Stand-in for Revit's CurveLoop: a chain of curves.
using System.Collections.Generic;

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
            XYZ a = curves[0].GetEndPoint(0), b = curves[0].GetEndPoint(1), c = curves[1].GetEndPoint(1);
            return Plane.CreateByNormalAndOrigin((b - a).CrossProduct(c - b), a);
        }
        public IEnumerator<Curve> GetEnumerator() { return curves.GetEnumerator(); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return curves.GetEnumerator(); }
    }
}
