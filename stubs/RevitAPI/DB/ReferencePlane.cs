// Stand-in for Revit's ReferencePlane: a work plane element.
namespace Autodesk.Revit.DB
{
    public class ReferencePlane : Element
    {
        protected ReferencePlane() { }
    }
}
