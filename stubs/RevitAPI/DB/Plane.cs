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

        /// <summary>The point of the plane nearest to p.</summary>
        public XYZ ProjectOnto(XYZ p) { return p - Normal * SignedDistanceTo(p); }
        /// <summary>The plane coordinates (along XVec and YVec from Origin) of p projected into the plane.</summary>
        public UV ProjectInto(XYZ p) { XYZ v = p - Origin; return new UV(v.DotProduct(XVec), v.DotProduct(YVec)); }
        /// <summary>Distance of p from the plane, positive on the side the normal points to.</summary>
        public double SignedDistanceTo(XYZ p) { return Normal.DotProduct(p - Origin); }
        public XYZ Evaluate(UV uv) { return Origin + XVec * uv.U + YVec * uv.V; }

        internal override GeometryObject Transformed(Transform t)
        {
            return new Plane { Origin = t.OfPoint(Origin), Normal = t.OfVector(Normal).Normalize(), XVec = t.OfVector(XVec).Normalize(), YVec = t.OfVector(YVec).Normalize() };
        }
    }
}
