// Stand-in for Revit's Grid: a grid line element.
namespace Autodesk.Revit.DB
{
    public class Grid : Element
    {
        protected Grid() { }
    }
}
