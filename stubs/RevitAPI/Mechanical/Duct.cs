// Stand-in for Revit's Autodesk.Revit.DB.Mechanical.Duct.
namespace Autodesk.Revit.DB.Mechanical
{
    public class Duct : MEPCurve
    {
        protected Duct() { }
        public bool IsPlaceholder { get { return false; } }
        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_DuctCurves; } }
    }
}
