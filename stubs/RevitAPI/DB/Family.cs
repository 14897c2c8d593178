// Stand-in for Revit's Family: its category and its symbols (types).
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class Family : Element
    {
        protected internal Family() { }

        public Category FamilyCategory { get { return Category; } }

        public ISet<ElementId> GetFamilySymbolIds()
        {
            return new HashSet<ElementId>(doc.elements.Values.OfType<FamilySymbol>().Where(s => s.familyId == id).Select(s => s.Id));
        }
    }
}
