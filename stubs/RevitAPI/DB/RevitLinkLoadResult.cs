// Stand-in for Revit's RevitLinkLoadResult: the id of the link type that RevitLinkType.Create made.
namespace Autodesk.Revit.DB
{
    public class RevitLinkLoadResult
    {
        public ElementId ElementId { get; internal set; }
    }
}
