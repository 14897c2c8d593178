// Stand-in for Revit's ElementCategoryFilter.
namespace Autodesk.Revit.DB
{
    public class ElementCategoryFilter : ElementQuickFilter
    {
        private readonly int category;
        public ElementCategoryFilter(BuiltInCategory category) : this(category, false) { }
        public ElementCategoryFilter(BuiltInCategory category, bool inverted) { this.category = (int)category; this.inverted = inverted; }
        public ElementCategoryFilter(ElementId categoryId) : this(categoryId, false) { }
        public ElementCategoryFilter(ElementId categoryId, bool inverted) { category = categoryId.IntegerValue; this.inverted = inverted; }
        public ElementId CategoryId { get { return new ElementId(category); } }
        internal override bool Match(Element e) { return e.categoryId == category; }
    }
}
