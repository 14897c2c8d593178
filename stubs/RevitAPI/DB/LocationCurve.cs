// Stand-in for Revit's LocationCurve.
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class LocationCurve : Location
    {
        private Curve curve;

        internal LocationCurve(Element owner, Curve curve) { this.owner = owner; this.curve = curve; }

        public Curve Curve { get { return curve; } set { owner.Touch(); curve = value; } }

        /// <summary>The walls whose location lines meet this one's end (0 start, 1 end), this wall included.</summary>
        public ElementArray get_ElementsAtJoin(int end)
        {
            var a = new ElementArray();
            XYZ p = curve.GetEndPoint(end);
            foreach (var w in owner.doc.elements.Values.OfType<Wall>())
                if (w.Location is LocationCurve lc && lc.curve.Distance(p) < 1e-6) a.Append(w);
            return a;
        }

        public override bool Move(XYZ translation) { Curve = curve.CreateTransformed(Transform.CreateTranslation(translation)); return true; }

        public override bool Rotate(Line axis, double angle)
        {
            Curve = curve.CreateTransformed(Transform.CreateRotationAtPoint(axis.Direction, angle, axis.Origin));
            return true;
        }
    }
}
