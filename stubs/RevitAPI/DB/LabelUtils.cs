// Stand-in for Revit's LabelUtils and UnitSymbolType: the user-visible name of a built-in parameter (the name its elements give it here) and of a parameter group (English labels); labels of unit enums are their names.
namespace Autodesk.Revit.DB
{
    public enum UnitSymbolType { UST_NONE, UST_M, UST_CM, UST_MM, UST_FOOT_SINGLE_QUOTE, UST_INCH_DOUBLE_QUOTE }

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
        /// <summary>A parameter group's name as the property palette shows it (English).</summary>
        public static string GetLabelFor(BuiltInParameterGroup parameterGroup)
        {
            switch (parameterGroup)
            {
                case BuiltInParameterGroup.PG_GEOMETRY: return "Dimensions";
                case BuiltInParameterGroup.PG_MATERIALS: return "Materials and Finishes";
                case BuiltInParameterGroup.INVALID: return "Other";
                default: return System.Globalization.CultureInfo.InvariantCulture.TextInfo.ToTitleCase(parameterGroup.ToString().Substring(3).Replace('_', ' ').ToLowerInvariant()); // PG_IDENTITY_DATA: "Identity Data"
            }
        }
        public static string GetLabelFor(UnitType unitType) { return unitType.ToString(); }
        public static string GetLabelFor(DisplayUnitType displayUnitType) { return displayUnitType.ToString(); }
        public static string GetLabelFor(UnitSymbolType unitSymbolType) { return unitSymbolType.ToString(); }
    }
}
