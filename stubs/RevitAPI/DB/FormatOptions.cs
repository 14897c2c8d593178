// Stand-in for Revit's FormatOptions (pre-2022 API).
namespace Autodesk.Revit.DB
{
    public class FormatOptions
    {
        public FormatOptions(DisplayUnitType displayUnits) { DisplayUnits = displayUnits; Accuracy = 0.01; }

        public DisplayUnitType DisplayUnits { get; set; }
        public double Accuracy { get; set; }
    }
}
