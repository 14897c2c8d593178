// Stand-in for Revit's HostObject; floors, ceilings and roofs (slabs) have the solid of their outline and type.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class HostObject : Element
    {
        protected HostObject() { }

        /// <summary>A slab's solid: the closed convex outline of its model-file geometry (a PolyLine, at its top) extruded down by its type's width.</summary>
        internal GeometryElement Slab(Options options)
        {
            var outline = geometry.OfType<PolyLine>().FirstOrDefault();
            var structure = (doc?.Lookup(typeId) as HostObjAttributes)?.structure;
            if (outline == null || structure == null) return base.get_Geometry(options);
            var corners = outline.GetCoordinates().ToList();
            if (corners.Count > 1 && corners[0].IsAlmostEqualTo(corners[corners.Count - 1])) corners.RemoveAt(corners.Count - 1);
            var list = new List<GeometryObject> { Solid.Extrude(corners, XYZ.BasisZ.Negate(), structure.GetWidth()) };
            list.AddRange(geometry.Where(g => g != outline));
            return new GeometryElement(list);
        }
    }
}
