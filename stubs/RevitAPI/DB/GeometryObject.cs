// Stand-in for Revit's GeometryObject: base of curves, polylines, solids and instances.
namespace Autodesk.Revit.DB
{
    public enum Visibility { Invisible = 0, Visible = 1 }

    public abstract class GeometryObject
    {
        internal abstract GeometryObject Transformed(Transform t);
        public Visibility Visibility { get { return Visibility.Visible; } }
    }
}
