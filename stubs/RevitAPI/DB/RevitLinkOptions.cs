// Stand-in for Revit's RevitLinkOptions: whether the link's path is relative (kept, not used: paths stay as given).
namespace Autodesk.Revit.DB
{
    public class RevitLinkOptions
    {
        public RevitLinkOptions(bool isRelative) { IsRelative = isRelative; }

        public bool IsRelative { get; private set; }
    }
}
