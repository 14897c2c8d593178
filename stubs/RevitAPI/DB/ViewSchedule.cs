// Stand-in for Revit's ViewSchedule (a schedule view; found by name, nothing computed).
namespace Autodesk.Revit.DB
{
    public class ViewSchedule : View
    {
        protected ViewSchedule() { }
    }
}
