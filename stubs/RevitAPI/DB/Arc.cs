// Stand-in for Revit's Arc: raw parameter is the angle from the X direction, computed for real.
using System;

namespace Autodesk.Revit.DB
{
    public class Arc : Curve
    {
        private XYZ center, xDir, yDir;
        private double radius;

        private Arc() { }

        public static Arc Create(Plane plane, double radius, double startAngle, double endAngle)
        {
            return Create(plane.Origin, radius, startAngle, endAngle, plane.XVec, plane.YVec);
        }

        public static Arc Create(XYZ center, double radius, double startAngle, double endAngle, XYZ xAxis, XYZ yAxis)
        {
            if (radius <= 0 || endAngle <= startAngle) throw new Autodesk.Revit.Exceptions.ArgumentException("The radius must be positive and the end angle greater than the start angle.");
            // Revit rejects axes that are not unit length or not perpendicular. This stub
            // normalizes both and does not check that they are perpendicular, so skewed axes give
            // an ellipse.
            return new Arc { center = center, radius = radius, xDir = xAxis.Normalize(), yDir = yAxis.Normalize(), start = startAngle, end = endAngle };
        }

        public XYZ Center { get { return center; } }
        public double Radius { get { return radius; } }
        public XYZ XDirection { get { return xDir; } }
        public XYZ YDirection { get { return yDir; } }
        public XYZ Normal { get { return xDir.CrossProduct(yDir).Normalize(); } }

        internal override XYZ At(double t) { return center + xDir * (radius * Math.Cos(t)) + yDir * (radius * Math.Sin(t)); }
        internal override double LengthBetween(double s, double e) { return radius * Math.Abs(e - s); }

        internal override double Nearest(XYZ p)
        {
            XYZ v = p - center;
            double t = Math.Atan2(v.DotProduct(yDir), v.DotProduct(xDir));
            while (t < start - 1e-9) t += 2 * Math.PI;
            while (t > start + 2 * Math.PI) t -= 2 * Math.PI;
            return t;
        }


        internal override GeometryObject Transformed(Transform t)
        {
            return new Arc { center = t.OfPoint(center), radius = radius * t.Scale, xDir = t.OfVector(xDir).Normalize(), yDir = t.OfVector(yDir).Normalize(), start = start, end = end, bound = bound };
        }
    }
}
