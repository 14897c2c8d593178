// Stand-in for Revit's LocationCurve.
namespace Autodesk.Revit.DB
{
    public class LocationCurve : Location
    {
        private Curve curve;

        internal LocationCurve(Element owner, Curve curve) { this.owner = owner; this.curve = curve; }

        public Curve Curve { get { return curve; } set { owner.Touch(); curve = value; } }

        public override bool Move(XYZ translation) { Curve = curve.CreateTransformed(Transform.CreateTranslation(translation)); return true; }

        public override bool Rotate(Line axis, double angle)
        {
            Curve = curve.CreateTransformed(Transform.CreateRotationAtPoint(axis.Direction, angle, axis.Origin));
            return true;
        }
    }
}
