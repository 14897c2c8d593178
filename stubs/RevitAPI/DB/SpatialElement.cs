// Stand-in for Revit's SpatialElement (rooms, spaces, areas): none are modelled here.
namespace Autodesk.Revit.DB
{
    public class SpatialElement : Element
    {
        protected SpatialElement() { }
    }
}
