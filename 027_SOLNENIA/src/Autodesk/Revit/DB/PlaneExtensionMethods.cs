namespace Autodesk.Revit.DB
{
    /// <summary>
    /// Projections onto a plane and points of a plane, in its coordinates (along XVec and YVec from Origin).
    /// </summary>
    public static class PlaneExtensionMethods
    {
        /// <summary>The point of the plane nearest to p.</summary>
        public static XYZ ProjectOnto(this Plane plane, XYZ p) { return p - plane.Normal * plane.SignedDistanceTo(p); }

        /// <summary>The plane coordinates of p projected into the plane.</summary>
        public static UV ProjectInto(this Plane plane, XYZ p) { XYZ v = p - plane.Origin; return new UV(v.DotProduct(plane.XVec), v.DotProduct(plane.YVec)); }

        /// <summary>Distance of p from the plane, positive on the side the normal points to.</summary>
        public static double SignedDistanceTo(this Plane plane, XYZ p) { return plane.Normal.DotProduct(p - plane.Origin); }

        /// <summary>The point of the plane at the plane coordinates uv.</summary>
        public static XYZ Evaluate(this Plane plane, UV uv) { return plane.Origin + plane.XVec * uv.U + plane.YVec * uv.V; }
    }
}
