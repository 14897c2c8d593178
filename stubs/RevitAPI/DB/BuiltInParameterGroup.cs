// Stand-in for Revit's BuiltInParameterGroup: the group a parameter is shown under (the groups the parts name).
namespace Autodesk.Revit.DB
{
    public enum BuiltInParameterGroup { INVALID = -1, PG_TEXT = -5000100, PG_GEOMETRY = -5000101, PG_DATA = -5000102, PG_IDENTITY_DATA = -5000103 }
}
