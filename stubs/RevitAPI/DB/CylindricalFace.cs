// Stand-in for Revit's CylindricalFace (a curved wall's face); this model makes none, so it has no extent.
namespace Autodesk.Revit.DB
{
    public class CylindricalFace : Face
    {
        internal CylindricalFace() { }
        public XYZ Origin { get; internal set; }
        public XYZ Axis { get; internal set; }
        public override XYZ ComputeNormal(UV point) { return XYZ.Zero; }
        public override BoundingBoxUV GetBoundingBox() { return new BoundingBoxUV(); }
        public override EdgeArrayArray EdgeLoops { get { return new EdgeArrayArray(); } }
        public override IntersectionResult Project(XYZ point) { return null; }
        internal override GeometryObject Transformed(Transform t) { return this; }
    }
}
