// Stand-in for Revit's FamilySymbolFilter: the symbols of one family.
namespace Autodesk.Revit.DB
{
    public class FamilySymbolFilter : ElementQuickFilter
    {
        private readonly int family;
        public FamilySymbolFilter(ElementId familyId) { family = familyId.IntegerValue; }
        internal override bool Match(Element e) { return e is FamilySymbol s && s.familyId == family; }
    }
}
