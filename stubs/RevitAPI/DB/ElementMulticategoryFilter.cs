// Stand-in for Revit's ElementMulticategoryFilter.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class ElementMulticategoryFilter : ElementQuickFilter
    {
        private readonly HashSet<int> categories;
        public ElementMulticategoryFilter(ICollection<BuiltInCategory> categories) : this(categories, false) { }
        public ElementMulticategoryFilter(ICollection<BuiltInCategory> categories, bool inverted) { this.categories = new HashSet<int>(categories.Select(c => (int)c)); this.inverted = inverted; }
        internal override bool Match(Element e) { return categories.Contains(e.categoryId); }
    }
}
