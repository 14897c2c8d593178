// Stand-in for Revit's CylindricalFace (a curved wall's face); this model makes none, so its tests answer "outside".
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class CylindricalFace : Face
    {
        internal CylindricalFace() { }
        public XYZ Origin { get; internal set; }
        public XYZ Axis { get; internal set; }
        public XYZ get_Radius(int index) { return null; }
        internal override GeometryObject Transformed(Transform t) { return this; }
        internal override bool Contains(XYZ p) { return false; }
        internal override XYZ PlanePoint(Curve c) { return null; }
        internal override IEnumerable<Curve> Boundary() { return Enumerable.Empty<Curve>(); }
        internal override double ComputeArea() { return 0; }
    }
}
