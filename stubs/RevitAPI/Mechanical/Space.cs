// Stand-in for Revit's Autodesk.Revit.DB.Mechanical.Space (an MEP space; no member called yet).
namespace Autodesk.Revit.DB.Mechanical
{
    public class Space : SpatialElement
    {
        protected Space() { }
    }
}
