// Stand-in for Revit's Autodesk.Revit.DB.Architecture.RoomFilter: passes rooms.
namespace Autodesk.Revit.DB.Architecture
{
    public class RoomFilter : ElementSlowFilter
    {
        internal override bool Match(Element e) { return e is Room; }
    }
}
