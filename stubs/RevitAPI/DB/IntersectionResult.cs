// Stand-in for Revit's IntersectionResult (result of Curve.Project, Face.Project and Face.Intersect).
namespace Autodesk.Revit.DB
{
    public class IntersectionResult
    {
        public XYZ XYZPoint { get; internal set; }
        public double Parameter { get; internal set; }
        public double Distance { get; internal set; }
        public UV UVPoint { get; internal set; }
    }
}
