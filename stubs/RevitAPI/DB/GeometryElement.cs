// Stand-in for Revit's GeometryElement: the list of an element's geometry objects.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class GeometryElement : GeometryObject, IEnumerable<GeometryObject>
    {
        internal readonly List<GeometryObject> items;

        internal GeometryElement(IEnumerable<GeometryObject> objects) { items = objects.ToList(); }

        public GeometryElement GetTransformed(Transform transform) { return (GeometryElement)Transformed(transform); }
        public IEnumerator<GeometryObject> GetEnumerator() { return items.GetEnumerator(); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return items.GetEnumerator(); }
        internal override GeometryObject Transformed(Transform t) { return new GeometryElement(items.Select(i => i.Transformed(t))); }
    }
}
