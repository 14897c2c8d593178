// Stand-in for Revit's BuiltInParameterGroup: the property-palette group a parameter is shown under (the names the suite uses).
namespace Autodesk.Revit.DB
{
    public enum BuiltInParameterGroup
    {
        INVALID = -1,
        PG_GENERAL = -5000101,
    }
}
