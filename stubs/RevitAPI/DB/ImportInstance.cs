// Stand-in for Revit's ImportInstance: an imported (CAD) drawing; its curves come from the model file as instance geometry.
namespace Autodesk.Revit.DB
{
    public class ImportInstance : Instance
    {
        protected ImportInstance() { }

        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_ImportObjectStyles; } }
    }
}
