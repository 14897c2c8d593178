// Stand-in for Revit's Autodesk.Revit.DB.Electrical.Conduit.
namespace Autodesk.Revit.DB.Electrical
{
    public class Conduit : MEPCurve
    {
        protected Conduit() { }
        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_Conduit; } }
    }
}
