// Stand-in for Revit's Autodesk.Revit.DB.Electrical.CableTrayType (a cable tray type: a named type in the model file).
namespace Autodesk.Revit.DB.Electrical
{
    public class CableTrayType : MEPCurveType
    {
        protected CableTrayType() { }
    }
}
