/*
 * Converts between Revit geometry types (XYZ, UV, PlanarFace) and MathNet.Spatial points, vectors
 * and planes, copying coordinates component by component. The face helpers build a Revit or
 * MathNet plane from a planar face's origin, normal or basis vectors.
 */
using System;
using System.Linq;

using MathNet.Spatial.Euclidean;

namespace Autodesk.Revit.DB
{
    public static class BRARINIXPointExtensionMethods
    {
        public static Point3D ToPoint3D(this XYZ pt)
        {
            return new Point3D(pt.X, pt.Y, pt.Z);
        }
        public static Vector3D ToVector3D(this XYZ pt)
        {
            return new Vector3D(pt.X, pt.Y, pt.Z);
        }
        public static XYZ  ToXYZ(this Point3D pt3d)
        {
            return new XYZ(pt3d.X, pt3d.Y, pt3d.Z);
        }
        public static XYZ ToXYZ(this Vector3D vec3d)
        {
            return new XYZ(vec3d.X, vec3d.Y, vec3d.Z);
        }
        /// <summary>
        /// The converted vector is normalized again, so the Revit result has unit length.
        /// </summary>
        public static XYZ ToXYZ(this UnitVector3D vec3d)
        {
            return new XYZ(vec3d.X, vec3d.Y, vec3d.Z).Normalize();
        }
        /// <summary>
        /// Z is dropped, so converting back through ToPoint3D(UV) gives Z = 0.
        /// </summary>
        public static UV ToUV(this Point3D pt3d)
        {
            return new UV(pt3d.X, pt3d.Y);
        }
        public static Point3D ToPoint3D (this UV uv)
        {
            return new Point3D(uv.U, uv.V, 0);
        }
        /// <summary>
        /// Each coordinate is rounded on its own with Math.Round's default to-even midpoint rule,
        /// so (1.234, 0.125, 2) with 2 decimals becomes (1.23, 0.12, 2).
        /// </summary>
        public static XYZ Round(this XYZ point, int decimals)
        {
            return new XYZ(Math.Round(point.X, decimals), Math.Round(point.Y, decimals), Math.Round(point.Z,decimals));
        }
    }
    public static class BRARINIXPlanarFaceEctensionMethods
    {
        /// <summary>
        /// Gets a plane from the face's origin and its X / Y vectors
        /// </summary>
        /// <param name="pf"></param>
        /// <returns></returns>
        public static Plane GetPlane(this PlanarFace pf)
        {
            var o = pf.Origin;
            var f = pf.FaceNormal;
            // The plane's normal follows from the face's XVector and YVector.
            return Plane.CreateByOriginAndBasis(o, pf.XVector, pf.YVector);
        }
        /// <summary>
        /// gets a Mathnet Plane.
        /// </summary>
        /// <param name="pf"></param>
        /// <returns></returns>
        public static MathNet.Spatial.Euclidean.Plane GetMathNetPlane(this PlanarFace pf)
        {
            var o = pf.Origin;
            var f = pf.FaceNormal;
            // The face normal is normalized before it becomes the MathNet plane normal.
            return new MathNet.Spatial.Euclidean.Plane(o.ToPoint3D(), f.ToVector3D().Normalize());
        }
        /// <summary>
        /// Gets Wall Planes!
        /// </summary>
        /// <param name="pf"></param>
        /// <returns></returns>
        public static Plane GetWallPlane(this PlanarFace pf)
        {
            // Crossing the face normal with Z gives a horizontal axis, e.g. normal (1,0,0) gives
            // (0,-1,0), so the plane is vertical. A face normal parallel to Z gives a zero cross
            // product.
            var xVec = pf.FaceNormal.CrossProduct(XYZ.BasisZ).Normalize();
            return Plane.CreateByOriginAndBasis(pf.Origin, xVec, XYZ.BasisZ);
        }
    }

}
