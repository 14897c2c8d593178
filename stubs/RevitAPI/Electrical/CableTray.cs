// Stand-in for Revit's Autodesk.Revit.DB.Electrical.CableTray.
namespace Autodesk.Revit.DB.Electrical
{
    public class CableTray : MEPCurve
    {
        protected CableTray() { }
        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_CableTray; } }
    }
}
