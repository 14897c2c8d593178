// Stand-in for Revit's LocationPoint.
namespace Autodesk.Revit.DB
{
    public class LocationPoint : Location
    {
        private XYZ point;
        private double rotation;
        /// <summary>The full orientation once the point was turned about an axis that is not vertical (else null: Rotation about Z).</summary>
        internal Transform orient;

        internal LocationPoint(Element owner, XYZ point, double rotation) { this.owner = owner; this.point = point; this.rotation = rotation; }

        public XYZ Point { get { return point; } set { owner.Touch(); point = value; } }
        public double Rotation { get { return rotation; } }

        public override bool Move(XYZ translation) { Point = point + translation; return true; }

        public override bool Rotate(Line axis, double angle)
        {
            owner.Touch();
            point = Transform.CreateRotationAtPoint(axis.Direction, angle, axis.Origin).OfPoint(point);
            if (orient == null && axis.Direction.CrossProduct(XYZ.BasisZ).IsZeroLength()) rotation += angle * System.Math.Sign(axis.Direction.Z);
            else orient = Transform.CreateRotation(axis.Direction, angle).Multiply(orient ?? Transform.CreateRotation(XYZ.BasisZ, rotation));
            return true;
        }

        internal static Transform Orientation(XYZ[] basisXZ)
        {
            var t = Transform.Identity;
            t.BasisX = basisXZ[0]; t.BasisZ = basisXZ[1]; t.BasisY = basisXZ[1].CrossProduct(basisXZ[0]);
            return t;
        }
    }
}
