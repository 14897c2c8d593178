// Stand-in for Revit's UnitUtils: converts internal units (feet, square feet, cubic feet, radians) to display units.
using System;

namespace Autodesk.Revit.DB
{
    public static class UnitUtils
    {
        public static double ConvertFromInternalUnits(double value, DisplayUnitType displayUnit)
        {
            switch (displayUnit)
            {
                case DisplayUnitType.DUT_METERS: case DisplayUnitType.DUT_METERS_CENTIMETERS: return value * 0.3048;
                case DisplayUnitType.DUT_DECIMETERS: return value * 3.048;
                case DisplayUnitType.DUT_CENTIMETERS: return value * 30.48;
                case DisplayUnitType.DUT_MILLIMETERS: return value * 304.8;
                case DisplayUnitType.DUT_FRACTIONAL_INCHES: case DisplayUnitType.DUT_DECIMAL_INCHES: return value * 12;
                case DisplayUnitType.DUT_SQUARE_METERS: return value * 0.09290304;
                case DisplayUnitType.DUT_CUBIC_METERS: return value * 0.028316846592;
                case DisplayUnitType.DUT_DECIMAL_DEGREES: return value * 180 / Math.PI;
                default: return value;
            }
        }
    }
}
