// Stand-in for Revit's Definition: a parameter's name and type.
namespace Autodesk.Revit.DB
{
    public abstract class Definition
    {
        public string Name { get; internal set; }
        public ParameterType ParameterType { get; internal set; }
        public BuiltInParameterGroup ParameterGroup { get; internal set; } = BuiltInParameterGroup.INVALID;

        /// <summary>The unit type that the parameter type measures in.</summary>
        public UnitType UnitType
        {
            get
            {
                // Only these five parameter types map here. Revit also gives unit types for other
                // measurable parameter types, such as the MEP ones.
                switch (ParameterType)
                {
                    case ParameterType.Length: return UnitType.UT_Length;
                    case ParameterType.Area: return UnitType.UT_Area;
                    case ParameterType.Volume: return UnitType.UT_Volume;
                    case ParameterType.Angle: return UnitType.UT_Angle;
                    case ParameterType.Number: return UnitType.UT_Number;
                    default: return UnitType.UT_Undefined;
                }
            }
        }
    }
}
