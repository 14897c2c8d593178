// Stand-in for Revit's CopyPasteOptions: the defaults (no duplicate-types handler).
namespace Autodesk.Revit.DB
{
    public class CopyPasteOptions
    {
    }
}
