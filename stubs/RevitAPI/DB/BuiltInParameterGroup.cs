// Stand-in for Revit's BuiltInParameterGroup: the property-palette group a parameter is shown under (the property palette's main groups).
namespace Autodesk.Revit.DB
{
    public enum BuiltInParameterGroup
    {
        INVALID = -1,
        PG_GENERAL = -5000101,
        PG_TEXT = -5000100,
        PG_GEOMETRY = -5000104,
        PG_DATA = -5000102,
        PG_IDENTITY_DATA = -5000103,
        PG_CONSTRAINTS = -5000097,
        PG_CONSTRUCTION = -5000105,
        PG_MATERIALS = -5000106,
        PG_GRAPHICS = -5000107,
        PG_MECHANICAL = -5000108,
        PG_ELECTRICAL = -5000109,
        PG_PLUMBING = -5000110,
        PG_STRUCTURAL = -5000111,
        PG_PHASING = -5000112,
        PG_VISIBILITY = -5000113,
        PG_FIRE_PROTECTION = -5000114,
        PG_ENERGY_ANALYSIS = -5000115,
    }
}
