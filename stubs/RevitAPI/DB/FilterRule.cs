// Stand-in for Revit's FilterRule: a test of one element, used by ElementParameterFilter.
namespace Autodesk.Revit.DB
{
    public abstract class FilterRule
    {
        internal abstract bool Match(Element e);
    }
}
