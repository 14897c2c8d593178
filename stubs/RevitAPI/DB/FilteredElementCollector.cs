// Stand-in for Revit's FilteredElementCollector: queries the model's elements through filters.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class FilteredElementCollector : IEnumerable<Element>, IDisposable
    {
        private readonly Document doc;
        private readonly List<ElementFilter> filters = new List<ElementFilter>();
        private readonly HashSet<int> only;
        private readonly int viewId = -1;

        public FilteredElementCollector(Document document) { doc = document; }

        /// <summary>Elements visible in a view: here the elements whose level is the view's level (all, for a view without level).</summary>
        public FilteredElementCollector(Document document, ElementId viewId) { doc = document; this.viewId = viewId.IntegerValue; }

        public FilteredElementCollector(Document document, ICollection<ElementId> elementIds)
        {
            doc = document;
            only = new HashSet<int>(elementIds.Select(i => i.IntegerValue));
        }

        public FilteredElementCollector OfClass(Type type) { return WherePasses(new ElementClassFilter(type)); }
        public FilteredElementCollector OfCategory(BuiltInCategory category) { return WherePasses(new ElementCategoryFilter(category)); }
        public FilteredElementCollector OfCategoryId(ElementId categoryId) { return WherePasses(new ElementCategoryFilter(categoryId)); }
        public FilteredElementCollector WhereElementIsElementType() { return WherePasses(new ElementIsElementTypeFilter()); }
        public FilteredElementCollector WhereElementIsNotElementType() { return WherePasses(new ElementIsElementTypeFilter(true)); }
        public FilteredElementCollector WherePasses(ElementFilter filter) { filters.Add(filter); return this; }
        public FilteredElementCollector WhereElementIsViewIndependent() { return this; }
        public FilteredElementCollector Excluding(ICollection<ElementId> idsToExclude) { var ex = new HashSet<int>(idsToExclude.Select(i => i.IntegerValue)); return WherePasses(new ElementIdSetFilter(ex)); }

        /// <summary>The elements whose id is not in the set (Excluding's work).</summary>
        private class ElementIdSetFilter : ElementFilter
        {
            private readonly HashSet<int> ids;
            public ElementIdSetFilter(HashSet<int> ids) { this.ids = ids; }
            internal override bool Match(Element e) { return !ids.Contains(e.id); }
        }

        private IEnumerable<Element> Items()
        {
            var view = viewId == -1 ? null : doc.Lookup(viewId) as View;
            foreach (var e in doc.elements.Values.ToList())
            {
                if (only != null && !only.Contains(e.id)) continue;
                if (view != null && (e is ElementType || (view.levelId != -1 && e.levelId != -1 && e.levelId != view.levelId))) continue;
                if (filters.All(f => f.Passes(e))) yield return e;
            }
        }

        public IList<Element> ToElements() { return Items().ToList(); }
        public ICollection<ElementId> ToElementIds() { return Items().Select(e => e.Id).ToList(); }
        public Element FirstElement() { return Items().FirstOrDefault(); }
        public ElementId FirstElementId() { var e = FirstElement(); return e == null ? ElementId.InvalidElementId : e.Id; }
        public int GetElementCount() { return Items().Count(); }
        public IEnumerator<Element> GetEnumerator() { return Items().GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
        public void Dispose() { }
    }

}
