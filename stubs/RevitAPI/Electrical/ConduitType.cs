// Stand-in for Revit's Autodesk.Revit.DB.Electrical.ConduitType (a conduit type: a named type in the model file).
namespace Autodesk.Revit.DB.Electrical
{
    public class ConduitType : MEPCurveType
    {
        protected ConduitType() { }
    }
}
