// Stand-in for Revit's FillPatternElement: a named fill pattern (the pattern itself is not modelled).
namespace Autodesk.Revit.DB
{
    public class FillPatternElement : Element
    {
        protected FillPatternElement() { }
    }
}
