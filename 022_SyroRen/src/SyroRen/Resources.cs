using Autodesk.Revit.UI;
using Autodesk.Revit.DB;

namespace SyroRen
{
    /// <summary>
    /// Small enums for a location choice and for a report designer mode.
    /// </summary>
    public enum LocationType
    {
        General = 0,
        Project = 1,
        Custom = 2
    }

    public enum ReportDesigner
    {
        Normal = 0,
        WithRibbon = 1
    }
}
