// Stand-in for Revit's NurbSpline: kept as its control points, evaluated as the polyline through them.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class NurbSpline : Curve
    {
        private List<XYZ> points;

        private NurbSpline() { }

        public static NurbSpline CreateCurve(IList<XYZ> controlPoints, IList<double> weights)
        {
            var n = new NurbSpline { points = controlPoints.ToList() };
            n.start = 0;
            for (int i = 0; i + 1 < n.points.Count; i++) n.end += n.points[i].DistanceTo(n.points[i + 1]);
            return n;
        }

        public IList<XYZ> CtrlPoints { get { return points; } }

        internal override XYZ At(double t)
        {
            for (int i = 0; i + 1 < points.Count; i++)
            {
                double l = points[i].DistanceTo(points[i + 1]);
                if (t <= l || i + 2 == points.Count) return points[i] + (points[i + 1] - points[i]) * (l > 0 ? t / l : 0);
                t -= l;
            }
            return points[0];
        }

        internal override double Nearest(XYZ p)
        {
            double best = double.MaxValue, bestT = 0, acc = 0;
            for (int i = 0; i + 1 < points.Count; i++)
            {
                var seg = Line.CreateBound(points[i], points[i + 1]);
                var r = seg.Project(p);
                if (r.Distance < best) { best = r.Distance; bestT = acc + r.Parameter; }
                acc += seg.Length;
            }
            return bestT;
        }

        internal override GeometryObject Transformed(Transform t) { return new NurbSpline { points = points.Select(t.OfPoint).ToList(), start = start, end = end, bound = bound }; }
    }
}
