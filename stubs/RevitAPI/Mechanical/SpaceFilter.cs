// Stand-in for Revit's Autodesk.Revit.DB.Mechanical.SpaceFilter: passes spaces.
namespace Autodesk.Revit.DB.Mechanical
{
    public class SpaceFilter : ElementSlowFilter
    {
        internal override bool Match(Element e) { return e is Space; }
    }
}
