// Stand-in for Revit's LabelUtils: the user-visible name of a parameter group (English labels).
namespace Autodesk.Revit.DB
{
    public static class LabelUtils
    {
        public static string GetLabelFor(BuiltInParameterGroup parameterGroup)
        {
            switch (parameterGroup)
            {
                case BuiltInParameterGroup.INVALID: return "Other";
                case BuiltInParameterGroup.PG_GENERAL: return "General";
                case BuiltInParameterGroup.PG_CONSTRAINTS: return "Constraints";
                case BuiltInParameterGroup.PG_GEOMETRY: return "Dimensions";
                case BuiltInParameterGroup.PG_IDENTITY_DATA: return "Identity Data";
                case BuiltInParameterGroup.PG_DATA: return "Data";
                case BuiltInParameterGroup.PG_TEXT: return "Text";
                default: return parameterGroup.ToString();
            }
        }
    }
}
