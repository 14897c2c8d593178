// Stand-in for Revit's Plane.
namespace Autodesk.Revit.DB
{
    public class Plane : GeometryObject, System.IDisposable
    {
        private Plane() { }

        public static Plane CreateByNormalAndOrigin(XYZ normal, XYZ origin)
        {
            XYZ n = normal.Normalize();
            XYZ x = (System.Math.Abs(n.Z) > 0.9 ? XYZ.BasisX : XYZ.BasisZ.CrossProduct(n)).Normalize();
            if (System.Math.Abs(n.Z) > 0.9) x = (x - n * x.DotProduct(n)).Normalize();
            return new Plane { Origin = origin, Normal = n, XVec = x, YVec = n.CrossProduct(x) };
        }

        public static Plane CreateByOriginAndBasis(XYZ origin, XYZ basisX, XYZ basisY)
        {
            return new Plane { Origin = origin, XVec = basisX.Normalize(), YVec = basisY.Normalize(), Normal = basisX.CrossProduct(basisY).Normalize() };
        }

        public void Dispose() { }

        public XYZ Origin { get; private set; }
        public XYZ Normal { get; private set; }
        public XYZ XVec { get; private set; }
        public XYZ YVec { get; private set; }

        internal override GeometryObject Transformed(Transform t)
        {
            return new Plane { Origin = t.OfPoint(Origin), Normal = t.OfVector(Normal).Normalize(), XVec = t.OfVector(XVec).Normalize(), YVec = t.OfVector(YVec).Normalize() };
        }
    }
}
