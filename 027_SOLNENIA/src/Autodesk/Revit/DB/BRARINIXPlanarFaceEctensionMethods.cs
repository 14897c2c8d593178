/*
 * Builds planes from a Revit planar face. One is a Revit plane on the face's own X and Y vectors,
 * one is a MathNet plane from the face's origin and unit normal, and one is a vertical plane
 * through the origin.
 */
using Autodesk.Revit.DB;
using System;

using MSM = MathNet.Spatial.Euclidean;

namespace Autodesk.Revit.DB
{
    public static class BRARINIXPlanarFaceEctensionMethods
    {
        public static Plane GetPlane(this PlanarFace pf)
        {
            XYZ origin = pf.Origin;
            XYZ normal = pf.FaceNormal;

            return Plane.CreateByOriginAndBasis(origin, pf.XVector, pf.YVector);
        }
        public static MSM.Plane GetMathNetPlane(this PlanarFace pf)
        {
            XYZ p0 = pf.Origin;
            XYZ normal = pf.FaceNormal;

            return new MSM.Plane(p0.ToPoint3D(), normal.ToVector3D().Normalize());
        }
        public static Plane GetWallPlane(this PlanarFace pf)
        {
            // A horizontal face has a normal parallel to Z, so this cross product is zero.
            XYZ wallDirectionInFace = pf.FaceNormal.CrossProduct(XYZ.BasisZ).Normalize();
            XYZ Origin = pf.Origin;
            XYZ vAxis = XYZ.BasisZ;
            return Plane.CreateByOriginAndBasis(Origin, wallDirectionInFace, vAxis);
        }
    }
}
