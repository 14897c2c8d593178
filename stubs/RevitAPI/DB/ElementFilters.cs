// Stand-in for Revit's ElementMulticategoryFilter, LogicalAndFilter, BoundingBoxContainsPointFilter and ElementIntersectsElementFilter (elements whose boxes, widened by their runs' sizes, overlap), computed for real.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class ElementMulticategoryFilter : ElementQuickFilter
    {
        private readonly HashSet<int> categories;
        public ElementMulticategoryFilter(ICollection<BuiltInCategory> categories) { this.categories = new HashSet<int>(categories.Select(c => (int)c)); }
        internal override bool Match(Element e) { return categories.Contains(e.categoryId); }
    }

    public class LogicalAndFilter : ElementFilter
    {
        private readonly ElementFilter a, b;
        public LogicalAndFilter(ElementFilter filter1, ElementFilter filter2) { a = filter1; b = filter2; }
        internal override bool Match(Element e) { return a.Passes(e) && b.Passes(e); }
    }

    public class BoundingBoxContainsPointFilter : ElementQuickFilter
    {
        private readonly XYZ point;
        public BoundingBoxContainsPointFilter(XYZ point) { this.point = point; }
        internal override bool Match(Element e)
        {
            var b = e.get_BoundingBox(null);
            return b != null && point.X >= b.Min.X - 1e-9 && point.Y >= b.Min.Y - 1e-9 && point.Z >= b.Min.Z - 1e-9 && point.X <= b.Max.X + 1e-9 && point.Y <= b.Max.Y + 1e-9 && point.Z <= b.Max.Z + 1e-9;
        }
    }

    public class ElementIntersectsElementFilter : ElementFilter
    {
        private readonly Element element;
        public ElementIntersectsElementFilter(Element element) : this(element, false) { }
        public ElementIntersectsElementFilter(Element element, bool inverted) { this.element = element; this.inverted = inverted; }

        private static BoundingBoxXYZ Box(Element e)
        {
            var b = e.get_BoundingBox(null);
            if (b == null || !(e is MEPCurve m)) return b;
            var c = m.ConnectorManager.Connectors.Cast<Connector>().First();
            // A rectangular duct 0.5 wide and 0.3 high widens its box by 0.25 on every side, and a
            // round one by its radius.
            double r = System.Math.Max(c.Radius, System.Math.Max(c.Width, c.Height) / 2);
            return new BoundingBoxXYZ { Min = b.Min - new XYZ(r, r, r), Max = b.Max + new XYZ(r, r, r) };
        }

        internal override bool Match(Element e)
        {
            if (e is ElementType || e.id == element.id) return false;
            var a = Box(element); var b = Box(e);
            return a != null && b != null && a.Min.X <= b.Max.X && b.Min.X <= a.Max.X && a.Min.Y <= b.Max.Y && b.Min.Y <= a.Max.Y && a.Min.Z <= b.Max.Z && b.Min.Z <= a.Max.Z;
        }
    }
}
