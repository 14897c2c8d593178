// Stand-in for Revit's LinePatternElement: a named line pattern (the pattern itself is not modelled).
namespace Autodesk.Revit.DB
{
    public class LinePatternElement : Element
    {
        protected LinePatternElement() { }
    }
}
