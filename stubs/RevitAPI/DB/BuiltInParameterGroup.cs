// Stand-in for Revit's BuiltInParameterGroup: the property-palette group a parameter is shown under (the names the suite uses).
namespace Autodesk.Revit.DB
{
    public enum BuiltInParameterGroup
    {
        INVALID = -1,
        PG_GENERAL = -5000101,
        PG_CONSTRAINTS = -5000000,
        PG_GEOMETRY = -5000105,
        PG_IDENTITY_DATA = -5000100,
        PG_DATA = -5000112,
        PG_TEXT = -5000123,
    }
}
