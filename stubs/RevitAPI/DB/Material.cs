// Stand-in for Revit's Material.
namespace Autodesk.Revit.DB
{
    public class Material : Element
    {
        protected Material() { }

        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_Materials; } }
    }
}
