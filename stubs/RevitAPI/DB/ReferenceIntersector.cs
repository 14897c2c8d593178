// Stand-in for Revit's ReferenceIntersector: casts a ray against the faces of the solids of the elements that pass its filter (and of the elements of linked models), computed for real.
using System;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public enum FindReferenceTarget { Element, Mesh, Edge, Curve, Face, All }
    public enum ElementReferenceType { REFERENCE_TYPE_NONE, REFERENCE_TYPE_LINEAR, REFERENCE_TYPE_SURFACE, REFERENCE_TYPE_FOREIGN, REFERENCE_TYPE_INSTANCE, REFERENCE_TYPE_CUT_EDGE, REFERENCE_TYPE_MESH, REFERENCE_TYPE_SUBELEMENT }

    public class ReferenceIntersector : IDisposable
    {
        private readonly ElementFilter filter;
        private readonly View3D view;

        public ReferenceIntersector(ElementFilter filter, FindReferenceTarget targetType, View3D view3d) { this.filter = filter; view = view3d; }

        public ReferenceWithContext FindNearest(XYZ origin, XYZ direction) { return Find(origin, direction).OrderBy(r => r.Proximity).FirstOrDefault(); }
        public IList<ReferenceWithContext> Find(XYZ origin, XYZ direction)
        {
            var hits = new List<ReferenceWithContext>();
            foreach (var e in view.Document.elements.Values.Where(filter.Passes))
            {
                var g = e.get_Geometry(new Options());
                if (g == null) continue;
                foreach (var f in Faces(g, Transform.Identity))
                {
                    double d;
                    XYZ p = f.Hit(origin, direction, out d);
                    if (p != null) hits.Add(new ReferenceWithContext(new Reference(e.Id, p) { ElementReferenceType = ElementReferenceType.REFERENCE_TYPE_SURFACE }, d));
                }
            }
            return hits;
        }

        private static IEnumerable<PlanarFace> Faces(GeometryElement g, Transform t)
        {
            foreach (var o in g)
            {
                if (o is Solid s) foreach (var f in s.faces) yield return (PlanarFace)f.Transformed(t);
                else if (o is GeometryInstance gi) foreach (var f in Faces(gi.SymbolGeometry, t.Multiply(gi.Transform))) yield return f;
            }
        }

        public void Dispose() { }
    }

    public class ReferenceWithContext
    {
        private readonly Reference reference;
        internal ReferenceWithContext(Reference reference, double proximity) { this.reference = reference; Proximity = proximity; }
        public double Proximity { get; private set; }
        public Reference GetReference() { return reference; }
    }
}
