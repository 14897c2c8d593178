// Stand-in for Revit's Curve: parameterised, bound or unbound, computed for real (feet).
using System;
using System.Collections.Generic;

namespace Autodesk.Revit.DB
{
    /// <summary>
    /// Only lines are fully handled here. For other curve types, Reversed, Offset and Intersect
    /// throw, whereas Revit handles every curve type.
    /// </summary>
    public abstract class Curve : GeometryObject
    {
        internal double start, end;
        internal bool bound = true;

        public bool IsBound { get { return bound; } }
        public Reference Reference { get; internal set; }

        /// <summary>The point at a raw parameter.</summary>
        internal abstract XYZ At(double rawParameter);
        /// <summary>The raw parameter of the point of the (unbound) curve nearest to p.</summary>
        internal abstract double Nearest(XYZ p);

        public double Length { get { return bound ? LengthBetween(start, end) : double.PositiveInfinity; } }
        internal virtual double LengthBetween(double s, double e) { return Math.Abs(e - s); }

        public XYZ GetEndPoint(int index)
        {
            if (!bound) throw new Autodesk.Revit.Exceptions.InvalidOperationException("The curve is unbound.");
            return At(index == 0 ? start : end);
        }

        public double GetEndParameter(int index) { return index == 0 ? start : end; }

        public XYZ Evaluate(double parameter, bool normalized)
        {
            return At(normalized ? ComputeRawParameter(parameter) : parameter);
        }

        public double ComputeNormalizedParameter(double rawParameter) { return (rawParameter - start) / (end - start); }
        internal double ComputeRawParameter(double normalizedParameter) { return start + normalizedParameter * (end - start); }
        internal bool IsInside(double parameter) { return !bound || (parameter >= Math.Min(start, end) - 1e-9 && parameter <= Math.Max(start, end) + 1e-9); }

        public IntersectionResult Project(XYZ point)
        {
            double t = Nearest(point);
            if (bound && !IsInside(t))
            {
                double ds = At(start).DistanceTo(point), de = At(end).DistanceTo(point);
                t = ds <= de ? start : end;
            }
            XYZ q = At(t);
            return new IntersectionResult { XYZPoint = q, Parameter = t, Distance = q.DistanceTo(point) };
        }

        public double Distance(XYZ point) { return Project(point).Distance; }

        public IList<XYZ> Tessellate()
        {
            // Every non-line curve is cut into 24 equal parameter steps. Revit's Tessellate
            // chooses the number of points from the curve and a tolerance.
            int n = this is Line ? 1 : 24;
            var list = new List<XYZ>();
            for (int i = 0; i <= n; i++) list.Add(At(start + (end - start) * i / n));
            return list;
        }

        public Curve CreateTransformed(Transform transform) { return (Curve)Transformed(transform); }

        public Curve CreateReversed() { return Reversed(); }
        internal virtual Curve Reversed() { throw new NotSupportedException("The stand-in reverses lines only."); }
        public Curve CreateOffset(double offsetDist, XYZ referenceVector) { return Offset(offsetDist, referenceVector); }
        internal virtual Curve Offset(double d, XYZ reference) { throw new NotSupportedException("The stand-in offsets lines only."); }

        public void MakeUnbound() { bound = false; }

        /// <summary>Where this curve meets another: computed for two lines (Overlap with the meeting point, else Disjoint).</summary>
        public SetComparisonResult Intersect(Curve curve, out IntersectionResultArray resultArray)
        {
            resultArray = null;
            if (!(this is Line a) || !(curve is Line b)) throw new NotSupportedException("The stand-in intersects lines only.");
            XYZ n = a.Direction.CrossProduct(b.Direction);
            // Parallel lines are reported as Disjoint here even when they are collinear and
            // overlap, a case Revit does not report as Disjoint.
            if (n.IsZeroLength()) return SetComparisonResult.Disjoint;
            XYZ w = b.Origin - a.Origin;
            double t = w.CrossProduct(b.Direction).DotProduct(n) / n.DotProduct(n);
            double u = w.CrossProduct(a.Direction).DotProduct(n) / n.DotProduct(n);
            XYZ p = a.Origin + a.Direction * t;
            if (p.DistanceTo(b.Origin + b.Direction * u) > 1e-6) return SetComparisonResult.Disjoint;
            double ta = a.Nearest(p), tb = b.Nearest(p);
            if (!a.IsInside(ta) || !b.IsInside(tb)) return SetComparisonResult.Disjoint;
            resultArray = new IntersectionResultArray { new IntersectionResult { XYZPoint = p, Parameter = ta } };
            return SetComparisonResult.Overlap;
        }
    }
}
