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
        public virtual bool IsInside(UV point) { return false; }
        public bool IsInside(UV point, out IntersectionResult result) { result = IsInside(point) ? new IntersectionResult { UVPoint = point } : null; return result != null; }
        public SetComparisonResult Intersect(Curve curve) { IntersectionResultArray r; return Intersect(curve, out r); }
        /// <summary>
        /// A face type that does not override this reports Disjoint for every curve, where Revit
        /// computes the intersection.
        /// </summary>
        public virtual SetComparisonResult Intersect(Curve curve, out IntersectionResultArray results) { results = null; return SetComparisonResult.Disjoint; }
        public ElementId MaterialElementId { get; internal set; } = ElementId.InvalidElementId;
    }
}
