using System;

using Autodesk.Revit.DB;
using MSM = MathNet.Spatial.Euclidean;

namespace Autodesk.Revit.DB
{
    /// <summary>
    /// Conversions between Revit XYZ/UV and MathNet.Spatial types.
    /// </summary>
    public static class BRARINIXPointExtensionMethods
    {
        /// <summary>
        /// Convert Revit point to MathNet
        /// </summary>
        /// <param name="pt"></param>
        /// <returns></returns>
        public static MSM.Point3D ToPoint3D(this XYZ pt)
        {
            return new MSM.Point3D(pt.X, pt.Y, pt.Z);
        }

        /// <summary>
        /// Convert Revit point to MathNet
        /// </summary>
        /// <param name="pt"></param>
        /// <returns></returns>
        public static MSM.Vector3D ToVector3D(this XYZ pt)
        {
            return new MSM.Vector3D(pt.X, pt.Y, pt.Z);
        }

        public static XYZ ToXYZ(this MSM.Point3D pt3d)
        {
            return new XYZ(pt3d.X, pt3d.Y, pt3d.Z);
        }

        public static XYZ ToXYZ(this MSM.Vector3D vec3d)
        {
            return new XYZ(vec3d.X, vec3d.Y, vec3d.Z);
        }

        public static XYZ ToXYZ(this MSM.UnitVector3D vec3d)
        {
            // Normalised again after conversion to keep the result a unit vector in Revit terms.
            return new XYZ(vec3d.X, vec3d.Y, vec3d.Z).Normalize();
        }

        public static UV ToUV(this MSM.Point3D pt3d)
        {
            // Drops Z; the inverse conversion from UV sets Z to 0.
            return new UV(pt3d.X, pt3d.Y);
        }

        public static MSM.Point3D ToPoint3D(this UV uv)
        {
            return new MSM.Point3D(uv.U, uv.V, 0);
        }
        /// <summary>
        /// Rounds this point's coordinates to the specified amount of digits.
        /// </summary>
        /// <param name="point">this point</param>
        /// <param name="decimals">number of digits after the . that are to be included</param>
        /// <returns>a new XYZ with the rounded coordinates</returns>
        public static XYZ Round(this XYZ point, int decimals)
        {
            return new XYZ(Math.Round(point.X, decimals),
            Math.Round(point.Y, decimals),
            Math.Round(point.Z, decimals));
        }
    }
}
