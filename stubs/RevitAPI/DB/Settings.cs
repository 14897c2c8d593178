// Stand-in for Revit's document Settings.
namespace Autodesk.Revit.DB
{
    public class Settings
    {
        internal Settings() { }
        public CategoryNameMap Categories { get; } = new CategoryNameMap();
    }
}
