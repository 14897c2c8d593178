// Stand-in for Revit's LocationPoint.
namespace Autodesk.Revit.DB
{
    public class LocationPoint : Location
    {
        private XYZ point;
        private double rotation;

        internal LocationPoint(Element owner, XYZ point, double rotation) { this.owner = owner; this.point = point; this.rotation = rotation; }

        public XYZ Point { get { return point; } set { owner.Touch(); point = value; } }
        public double Rotation { get { return rotation; } }

        public override bool Move(XYZ translation) { Point = point + translation; return true; }

        public override bool Rotate(Line axis, double angle)
        {
            owner.Touch();
            point = Transform.CreateRotationAtPoint(axis.Direction, angle, axis.Origin).OfPoint(point);
            rotation += axis.Direction.Z < 0 ? -angle : angle;
            return true;
        }
    }
}
