// Stand-in for Revit's Face (a surface of a solid; this model holds no solids, so none is ever made).
namespace Autodesk.Revit.DB
{
    public abstract class Face : GeometryObject
    {
        public double Area { get { return 0; } }
        public Reference Reference { get; internal set; }
    }
}
