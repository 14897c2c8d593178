// Stand-in for Revit's Face: a surface of a solid (the solids of this model have planar faces only).
namespace Autodesk.Revit.DB
{
    public abstract class Face : GeometryObject
    {
        public virtual double Area { get { return 0; } }
        public Reference Reference { get; internal set; }
        public abstract XYZ ComputeNormal(UV point);
        public abstract BoundingBoxUV GetBoundingBox();
        public abstract EdgeArrayArray EdgeLoops { get; }
        public abstract IntersectionResult Project(XYZ point);
    }
}
