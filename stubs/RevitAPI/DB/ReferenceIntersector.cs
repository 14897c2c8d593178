// Stand-in for Revit's ReferenceIntersector: casts a ray against the bounding boxes of the elements that pass the filter.
using System;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class ReferenceIntersector : IDisposable
    {
        private readonly ElementFilter filter;
        private readonly View3D view;

        public ReferenceIntersector(ElementFilter filter, FindReferenceTarget targetType, View3D view3d) { this.filter = filter; view = view3d; }

        /// <summary>The nearest element box that the ray from origin along direction enters (null when it hits none).</summary>
        public ReferenceWithContext FindNearest(XYZ origin, XYZ direction)
        {
            ReferenceWithContext best = null;
            foreach (var e in view.Document.elements.Values.Where(filter.Passes))
            {
                var box = e.get_BoundingBox(null);
                if (box == null) continue;
                double t = Hit(origin, direction.Normalize(), box.Min, box.Max);
                if (t >= 0 && (best == null || t < best.Proximity))
                    best = new ReferenceWithContext(new Reference(e.Id, origin + direction.Normalize() * t), t);
            }
            return best;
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

        public void Dispose() { }
    }
}
