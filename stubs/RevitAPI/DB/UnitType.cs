// Stand-in for Revit's UnitType (pre-2022 API).
namespace Autodesk.Revit.DB
{
    public enum UnitType { UT_Undefined = -2, UT_Custom = -1, UT_Length = 0, UT_Area, UT_Volume, UT_Angle, UT_Number, UT_SheetLength, UT_SiteAngle, UT_Slope, UT_Mass, UT_Force, UT_Electrical_Current, UT_HVAC_Airflow, UT_Piping_Flow, UT_Piping_Velocity, UT_HVAC_Velocity }
}
