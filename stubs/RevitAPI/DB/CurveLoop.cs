// Stand-in for Revit's CurveLoop: a chain of curves.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class CurveLoop : IEnumerable<Curve>
    {
        internal readonly List<Curve> curves = new List<Curve>();
        public CurveLoop() { }
        public static CurveLoop Create(IList<Curve> curves) { var l = new CurveLoop(); l.curves.AddRange(curves); return l; }
        public void Append(Curve curve) { curves.Add(curve); }
        public int NumberOfCurves() { return curves.Count; }
        public IEnumerator<Curve> GetEnumerator() { return curves.GetEnumerator(); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return curves.GetEnumerator(); }
        internal List<XYZ> Points() { return curves.Select(c => c.GetEndPoint(0)).ToList(); }
    }
}
