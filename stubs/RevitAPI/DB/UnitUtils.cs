// Stand-in for Revit's UnitUtils (pre-2022 API): converts between internal units (feet, radians) and display units.
using System;

namespace Autodesk.Revit.DB
{
    public static class UnitUtils
    {
        private static double Factor(DisplayUnitType unit)
        {
            switch (unit)
            {
                case DisplayUnitType.DUT_METERS: return 0.3048;
                case DisplayUnitType.DUT_CENTIMETERS: return 30.48;
                case DisplayUnitType.DUT_MILLIMETERS: return 304.8;
                case DisplayUnitType.DUT_DECIMETERS: return 3.048;
                case DisplayUnitType.DUT_DECIMAL_INCHES: return 12;
                case DisplayUnitType.DUT_DECIMAL_DEGREES: return 180 / Math.PI;
                // Unlisted units, such as square metres, pass through unchanged here. Revit
                // converts each unit by its own factor.
                default: return 1;
            }
        }

        public static double ConvertFromInternalUnits(double value, DisplayUnitType displayUnit) { return value * Factor(displayUnit); }
        public static double ConvertToInternalUnits(double value, DisplayUnitType displayUnit) { return value / Factor(displayUnit); }
        public static System.Collections.Generic.IList<UnitType> GetValidUnitTypes() { return (UnitType[])System.Enum.GetValues(typeof(UnitType)); }
    }
}
