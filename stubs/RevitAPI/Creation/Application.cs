// Stand-in for Revit's Autodesk.Revit.Creation.Application: factories for geometry options, curve arrays, category sets and bindings.
using Autodesk.Revit.DB;

namespace Autodesk.Revit.Creation
{
    public class Application
    {
        internal Application() { }

        public Options NewGeometryOptions() { return new Options(); }
        public CurveArray NewCurveArray() { return new CurveArray(); }
        public CategorySet NewCategorySet() { return new CategorySet(); }
        public InstanceBinding NewInstanceBinding(CategorySet categories) { return new InstanceBinding(categories); }
        public TypeBinding NewTypeBinding(CategorySet categories) { return new TypeBinding(categories); }
    }
}
