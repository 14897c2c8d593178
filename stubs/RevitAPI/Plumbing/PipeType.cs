// Stand-in for Revit's Autodesk.Revit.DB.Plumbing.PipeType (a pipe type: a named type in the model file).
namespace Autodesk.Revit.DB.Plumbing
{
    public class PipeType : MEPCurveType
    {
        protected PipeType() { }
    }
}
