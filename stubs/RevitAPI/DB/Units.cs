// Stand-in for Revit's Units (pre-2022 API): display units per unit type and the decimal symbol, saved in the model file.
using System;
using System.Collections.Generic;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public enum UnitSystem { Metric, Imperial }
    public enum DecimalSymbol { DST_DOT, DST_COMMA }

    public class Units
    {
        private readonly Dictionary<UnitType, FormatOptions> options = new Dictionary<UnitType, FormatOptions>();

        public Units(UnitSystem unitSystem)
        {
            bool metric = unitSystem == UnitSystem.Metric;
            options[UnitType.UT_Length] = new FormatOptions(metric ? DisplayUnitType.DUT_MILLIMETERS : DisplayUnitType.DUT_FEET_FRACTIONAL_INCHES);
            options[UnitType.UT_Area] = new FormatOptions(metric ? DisplayUnitType.DUT_SQUARE_METERS : DisplayUnitType.DUT_SQUARE_FEET);
            options[UnitType.UT_Volume] = new FormatOptions(metric ? DisplayUnitType.DUT_CUBIC_METERS : DisplayUnitType.DUT_CUBIC_FEET);
            options[UnitType.UT_Angle] = new FormatOptions(DisplayUnitType.DUT_DECIMAL_DEGREES);
            DecimalSymbol = metric ? DecimalSymbol.DST_COMMA : DecimalSymbol.DST_DOT;
        }

        public DecimalSymbol DecimalSymbol { get; set; }

        public void SetFormatOptions(UnitType unitType, FormatOptions options) { this.options[unitType] = options; }

        public FormatOptions GetFormatOptions(UnitType unitType)
        {
            FormatOptions f;
            // Unit types never set here get DUT_GENERAL. Revit's Units hold format options for
            // every unit type.
            return options.TryGetValue(unitType, out f) ? f : new FormatOptions(DisplayUnitType.DUT_GENERAL);
        }

        internal XElement Save()
        {
            // Only the length units and decimal symbol are saved, so other options reload as
            // metric defaults. Revit saves all project units.
            return new XElement("Units", new XAttribute("length", GetFormatOptions(UnitType.UT_Length).DisplayUnits), new XAttribute("decimal", DecimalSymbol));
        }

        internal static Units Load(XElement x)
        {
            var u = new Units(UnitSystem.Metric);
            if (x == null) return u;
            if (x.Attribute("length") != null) u.options[UnitType.UT_Length] = new FormatOptions((DisplayUnitType)Enum.Parse(typeof(DisplayUnitType), (string)x.Attribute("length"), true));
            if (x.Attribute("decimal") != null) u.DecimalSymbol = (DecimalSymbol)Enum.Parse(typeof(DecimalSymbol), (string)x.Attribute("decimal"), true);
            return u;
        }
    }
}
