// Stand-in for Revit's Autodesk.Revit.DB.Architecture.Room (imported by the parts; no member called yet).
namespace Autodesk.Revit.DB.Architecture
{
    public class Room : SpatialElement
    {
        protected Room() { }
    }
}
