// Stand-in for Revit's UnitUtils (pre-2022 API): conversion between internal units (feet, radians) and display units, computed for real.
using System;
using System.Collections.Generic;

namespace Autodesk.Revit.DB
{
    public static class UnitUtils
    {
        /// <summary>How many display units one internal unit is.</summary>
        private static double Factor(DisplayUnitType unit)
        {
            switch (unit)
            {
                case DisplayUnitType.DUT_METERS: return 0.3048;
                case DisplayUnitType.DUT_DECIMETERS: return 3.048;
                case DisplayUnitType.DUT_CENTIMETERS: return 30.48;
                case DisplayUnitType.DUT_MILLIMETERS: return 304.8;
                case DisplayUnitType.DUT_DECIMAL_INCHES:
                case DisplayUnitType.DUT_FRACTIONAL_INCHES: return 12;
                case DisplayUnitType.DUT_SQUARE_METERS: return 0.09290304;
                case DisplayUnitType.DUT_CUBIC_METERS: return 0.028316846592;
                case DisplayUnitType.DUT_DECIMAL_DEGREES:
                case DisplayUnitType.DUT_DEGREES_AND_MINUTES: return 180 / Math.PI;
                default: return 1;
            }
        }

        public static double ConvertFromInternalUnits(double value, DisplayUnitType displayUnit) { return value * Factor(displayUnit); }
        public static double ConvertToInternalUnits(double value, DisplayUnitType displayUnit) { return value / Factor(displayUnit); }
        public static IList<UnitType> GetValidUnitTypes() { return (UnitType[])Enum.GetValues(typeof(UnitType)); }
    }
}
