// Stand-in for Revit's BuiltInParameter: the names the suite uses (numbers are this stand-in's own; any int casts in and works as a key).
namespace Autodesk.Revit.DB
{
    public enum BuiltInParameter
    {
        INVALID = -1,
        ALL_MODEL_MARK = -1900001,
        ALL_MODEL_TYPE_NAME = -1900002,
        ALL_MODEL_FAMILY_NAME = -1900003,
        ELEM_FAMILY_PARAM = -1900004,
        ELEM_TYPE_PARAM = -1900005,
        ELEM_FAMILY_AND_TYPE_PARAM = -1900006,
        SYMBOL_NAME_PARAM = -1900007,
        SYMBOL_FAMILY_NAME_PARAM = -1900008,
        FAMILY_WIDTH_PARAM = -1900009,
        FAMILY_HEIGHT_PARAM = -1900010,
        WALL_BASE_CONSTRAINT = -1900011,
        WALL_BASE_OFFSET = -1900012,
        WALL_HEIGHT_TYPE = -1900013,
        WALL_TOP_OFFSET = -1900014,
        WALL_USER_HEIGHT_PARAM = -1900015,
        WALL_ATTR_WIDTH_PARAM = -1900016,
        CURVE_ELEM_LENGTH = -1900017,
        LEVEL_ELEV = -1900018,
        FAMILY_LEVEL_PARAM = -1900019,
        INSTANCE_ELEVATION_PARAM = -1900020,
        INSTANCE_SILL_HEIGHT_PARAM = -1900021,
        ALL_MODEL_INSTANCE_COMMENTS = -1900022,
        ALL_MODEL_DESCRIPTION = -1900023,
        PROJECT_NAME = -1900024,
        PROJECT_NUMBER = -1900025,
        HOST_AREA_COMPUTED = -1900026,
    }
}
