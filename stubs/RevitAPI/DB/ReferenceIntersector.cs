// Stand-in for Revit's ReferenceIntersector: casts a ray against the faces of the solids of the elements that pass its filter (and of the elements of linked models; an element without solids, such as a duct here, by its bounding box), computed for real.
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
                var faces = g == null ? new List<PlanarFace>() : Faces(g, Transform.Identity).ToList();
                foreach (var f in faces)
                {
                    double d;
                    XYZ p = f.Hit(origin, direction, out d);
                    if (p != null) hits.Add(new ReferenceWithContext(new Reference(e.Id, p) { ElementReferenceType = ElementReferenceType.REFERENCE_TYPE_SURFACE }, d));
                }
                var box = faces.Count == 0 ? e.get_BoundingBox(null) : null;
                double t = box == null ? -1 : Hit(origin, direction.Normalize(), box.Min, box.Max);
                if (t >= 0) hits.Add(new ReferenceWithContext(new Reference(e.Id, origin + direction.Normalize() * t), t));
            }
            return hits;
        }

        /// <summary>Slab test: the distance at which the ray enters the box, -1 if it misses.</summary>
        private static double Hit(XYZ o, XYZ d, XYZ min, XYZ max)
        {
            double near = double.NegativeInfinity, far = double.PositiveInfinity;
            double[] os = { o.X, o.Y, o.Z }, ds = { d.X, d.Y, d.Z }, lo = { min.X, min.Y, min.Z }, hi = { max.X, max.Y, max.Z };
            for (int i = 0; i < 3; i++)
            {
                if (Math.Abs(ds[i]) < 1e-12) { if (os[i] < lo[i] - 1e-9 || os[i] > hi[i] + 1e-9) return -1; continue; }
                double t1 = (lo[i] - os[i]) / ds[i], t2 = (hi[i] - os[i]) / ds[i];
                near = Math.Max(near, Math.Min(t1, t2));
                far = Math.Min(far, Math.Max(t1, t2));
            }
            return near <= far && far >= 0 ? Math.Max(near, 0) : -1;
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
