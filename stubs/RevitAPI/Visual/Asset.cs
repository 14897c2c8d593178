// Stand-in for Revit's Autodesk.Revit.DB.Visual.Asset (imported by the parts; no member called yet).
namespace Autodesk.Revit.DB.Visual
{
    public class Asset
    {
        internal Asset() { }
    }
}
