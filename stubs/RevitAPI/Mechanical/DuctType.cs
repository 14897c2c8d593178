// Stand-in for Revit's Autodesk.Revit.DB.Mechanical.DuctType (a duct type: a named type in the model file).
namespace Autodesk.Revit.DB.Mechanical
{
    public class DuctType : MEPCurveType
    {
        protected DuctType() { }
    }
}
