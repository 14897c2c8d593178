// Stand-in for Revit's Autodesk.Revit.DB.Electrical.WireType (a wire type: a named type in the model file).
namespace Autodesk.Revit.DB.Electrical
{
    public class WireType : ElementType
    {
        protected WireType() { }
    }
}
