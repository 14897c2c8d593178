// Stand-in for Revit's ElementIntersectsElementFilter: this model holds no solids, so elements pass whose bounding boxes overlap the given element's.
namespace Autodesk.Revit.DB
{
    public class ElementIntersectsElementFilter : ElementSlowFilter
    {
        private readonly Element element;
        public ElementIntersectsElementFilter(Element element, bool inverted) { this.element = element; this.inverted = inverted; }

        internal override bool Match(Element e)
        {
            BoundingBoxXYZ a = element.get_BoundingBox(null), b = e.get_BoundingBox(null);
            return a != null && b != null && a.Min.X <= b.Max.X && b.Min.X <= a.Max.X && a.Min.Y <= b.Max.Y && b.Min.Y <= a.Max.Y && a.Min.Z <= b.Max.Z && b.Min.Z <= a.Max.Z;
        }
    }
}
