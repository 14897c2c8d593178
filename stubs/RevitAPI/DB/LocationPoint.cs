// Stand-in for Revit's LocationPoint: the point and the orientation (rotation about Z, or any turn about a tilted axis) of a placed element.
namespace Autodesk.Revit.DB
{
    public class LocationPoint : Location
    {
        private XYZ point;
        /// <summary>The element's axes (rotation only, no origin).</summary>
        internal Transform frame;

        internal LocationPoint(Element owner, XYZ point, double rotation) : this(owner, point, Transform.CreateRotation(XYZ.BasisZ, rotation)) { }
        internal LocationPoint(Element owner, XYZ point, Transform frame) { this.owner = owner; this.point = point; this.frame = frame; }

        public XYZ Point { get { return point; } set { owner.Touch(); point = value; } }
        public double Rotation { get { return System.Math.Atan2(frame.BasisX.Y, frame.BasisX.X); } }
        /// <summary>Whether the element stands upright (turned about Z only).</summary>
        internal bool Upright { get { return frame.BasisZ.IsAlmostEqualTo(XYZ.BasisZ, 1e-9); } }

        public override bool Move(XYZ translation) { Point = point + translation; return true; }

        public override bool Rotate(Line axis, double angle)
        {
            owner.Touch();
            var t = Transform.CreateRotationAtPoint(axis.Direction, angle, axis.Origin);
            point = t.OfPoint(point);
            var r = Transform.CreateRotation(axis.Direction, angle).Multiply(frame);
            r.Origin = XYZ.Zero;
            frame = r;
            return true;
        }
    }
}
