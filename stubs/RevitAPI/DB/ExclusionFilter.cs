// Stand-in for Revit's ExclusionFilter: passes every element but the given ids.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class ExclusionFilter : ElementQuickFilter
    {
        private readonly HashSet<int> ids;
        public ExclusionFilter(ICollection<ElementId> idsToExclude) { ids = new HashSet<int>(idsToExclude.Select(i => i.IntegerValue)); }
        internal override bool Match(Element e) { return !ids.Contains(e.id); }
    }
}
