// Stand-in for Revit's Autodesk.Revit.DB.Mechanical.Duct.
namespace Autodesk.Revit.DB.Mechanical
{
    public class Duct : MEPCurve
    {
        protected Duct() { }
        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_DuctCurves; } }
    }
}
