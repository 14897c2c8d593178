// Stand-in for Revit's GeometryObject: base of curves, polylines, solids and instances.
namespace Autodesk.Revit.DB
{
    public abstract class GeometryObject
    {
        internal abstract GeometryObject Transformed(Transform t);
    }
}
