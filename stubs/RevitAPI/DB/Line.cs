// Stand-in for Revit's Line: raw parameter is the distance from the start point along the direction.
namespace Autodesk.Revit.DB
{
    public class Line : Curve
    {
        private XYZ origin, direction;

        private Line() { }

        public static Line CreateBound(XYZ endpoint1, XYZ endpoint2)
        {
            double len = endpoint1.DistanceTo(endpoint2);
            if (len < 1e-6) throw new Autodesk.Revit.Exceptions.ArgumentException("Curve length is too small for Revit's tolerance (as identified by Application.ShortCurveTolerance).");
            return new Line { origin = endpoint1, direction = endpoint2.Subtract(endpoint1).Divide(len), start = 0, end = len };
        }

        public static Line CreateUnbound(XYZ origin, XYZ direction)
        {
            return new Line { origin = origin, direction = direction.Normalize(), start = 0, end = 0, bound = false };
        }

        public XYZ Origin { get { return bound ? At(start) : origin; } }
        public XYZ Direction { get { return direction; } }

        internal override XYZ At(double t) { return origin.Add(direction.Multiply(t)); }
        internal override double Nearest(XYZ p) { return p.Subtract(origin).DotProduct(direction); }

        internal override Curve Reversed() { return bound ? CreateBound(GetEndPoint(1), GetEndPoint(0)) : CreateUnbound(origin, direction.Negate()); }
        internal override Curve Offset(double d, XYZ reference) { return CreateTransformed(Transform.CreateTranslation(direction.CrossProduct(reference).Normalize() * d)); }

        internal override GeometryObject Transformed(Transform t)
        {
            return new Line { origin = t.OfPoint(origin), direction = t.OfVector(direction).Normalize(), start = start, end = end, bound = bound };
        }
    }
}
