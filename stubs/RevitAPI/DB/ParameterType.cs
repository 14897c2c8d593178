// Stand-in for Revit's ParameterType (pre-2022 API).
namespace Autodesk.Revit.DB
{
    public enum ParameterType { Invalid, Text, Integer, Number, Length, Area, Volume, Angle, URL, Material, YesNo, FamilyType, Image, MultilineText }
}
