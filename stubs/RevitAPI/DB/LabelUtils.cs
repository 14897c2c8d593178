// Stand-in for Revit's LabelUtils and UnitSymbolType: labels of unit enums are their names here.
namespace Autodesk.Revit.DB
{
    public enum UnitSymbolType { UST_NONE, UST_M, UST_CM, UST_MM, UST_FOOT_SINGLE_QUOTE, UST_INCH_DOUBLE_QUOTE }

    public static class LabelUtils
    {
        public static string GetLabelFor(UnitType unitType) { return unitType.ToString(); }
        public static string GetLabelFor(DisplayUnitType displayUnitType) { return displayUnitType.ToString(); }
        public static string GetLabelFor(UnitSymbolType unitSymbolType) { return unitSymbolType.ToString(); }
    }
}
