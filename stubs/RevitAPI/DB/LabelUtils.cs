// Stand-in for Revit's LabelUtils: the user-visible name of a built-in parameter (the name its elements give it here).
namespace Autodesk.Revit.DB
{
    public static class LabelUtils
    {
        public static string GetLabelFor(BuiltInParameter parameter)
        {
            switch (parameter)
            {
                case BuiltInParameter.INSTANCE_ELEVATION_PARAM: return "Elevation";
                case BuiltInParameter.FAMILY_LEVEL_PARAM: return "Level";
                case BuiltInParameter.FAMILY_BASE_LEVEL_PARAM: return "Base Level";
                case BuiltInParameter.SCHEDULE_LEVEL_PARAM: return "Level";
                case BuiltInParameter.INSTANCE_REFERENCE_LEVEL_PARAM: return "Reference Level";
                default: return parameter.ToString();
            }
        }
    }
}
