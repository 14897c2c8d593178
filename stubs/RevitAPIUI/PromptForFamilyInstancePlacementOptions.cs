// Stand-in for Revit's PromptForFamilyInstancePlacementOptions (options of a family instance placement; created only).
namespace Autodesk.Revit.UI
{
    public class PromptForFamilyInstancePlacementOptions { }
}
