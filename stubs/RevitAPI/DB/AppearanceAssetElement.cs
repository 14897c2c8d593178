// Stand-in for Revit's AppearanceAssetElement (a material's render appearance, by name only).
namespace Autodesk.Revit.DB
{
    public class AppearanceAssetElement : Element
    {
        protected AppearanceAssetElement() { }

        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_AppearanceAsset; } }
    }
}
