// Stand-in for Revit's FormatOptions (pre-2022 API).
namespace Autodesk.Revit.DB
{
    public class FormatOptions
    {
        public FormatOptions(DisplayUnitType displayUnits) { DisplayUnits = displayUnits; Accuracy = 0.01; }
        public FormatOptions(FormatOptions other)
        {
            DisplayUnits = other.DisplayUnits; Accuracy = other.Accuracy; UnitSymbol = other.UnitSymbol; UseDefault = other.UseDefault;
            UseDigitGrouping = other.UseDigitGrouping; UsePlusPrefix = other.UsePlusPrefix; SuppressSpaces = other.SuppressSpaces;
            SuppressLeadingZeros = other.SuppressLeadingZeros; SuppressTrailingZeros = other.SuppressTrailingZeros;
        }

        public DisplayUnitType DisplayUnits { get; set; }
        public double Accuracy { get; set; }
        public UnitSymbolType UnitSymbol { get; set; } = UnitSymbolType.UST_NONE;
        public bool UseDefault { get; set; }
        public bool UseDigitGrouping { get; set; }
        public bool UsePlusPrefix { get; set; }
        public bool SuppressSpaces { get; set; }
        public bool SuppressLeadingZeros { get; set; }
        public bool SuppressTrailingZeros { get; set; }
        /// <summary>
        /// These checks return true for every display unit in this stub; Revit answers per unit,
        /// and some units, such as fractional feet and inches, give false.
        /// </summary>
        public bool CanHaveUnitSymbol() { return true; }
        public bool CanUsePlusPrefix() { return true; }
        public bool CanSuppressSpaces() { return true; }
        public bool CanSuppressLeadingZeros() { return true; }
        public bool CanSuppressTrailingZeros() { return true; }
    }
}
