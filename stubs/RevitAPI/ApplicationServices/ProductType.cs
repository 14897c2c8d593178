// Stand-in for Revit's ProductType: which Revit product runs.
namespace Autodesk.Revit.ApplicationServices
{
    public enum ProductType { Unknown = -1, Revit = 0, MEP = 1, Architecture = 2, Structure = 3, LT = 4 }
}
