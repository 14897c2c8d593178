// Stand-in for Revit's DuctType: a duct run type with its routing preferences (see MEPCurveType).
namespace Autodesk.Revit.DB.Mechanical
{
    public class DuctType : MEPCurveType
    {
        protected DuctType() { }
    }
}
