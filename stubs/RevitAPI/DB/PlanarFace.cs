// Stand-in for Revit's PlanarFace: a flat polygon face (outer loop of points) with its normal; intersections computed for real.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class PlanarFace : Face
    {
        internal List<XYZ> loop;

        internal PlanarFace(IList<XYZ> points)
        {
            loop = points.ToList();
            XYZ n = XYZ.Zero;
            for (int i = 0; i < loop.Count; i++) n = n + (loop[i] - loop[0]).CrossProduct(loop[(i + 1) % loop.Count] - loop[0]);
            FaceNormal = n.Normalize();
            Origin = loop[0];
            XVector = (loop[1] - loop[0]).Normalize();
            YVector = FaceNormal.CrossProduct(XVector);
        }

        public XYZ FaceNormal { get; private set; }
        public XYZ Origin { get; private set; }
        public XYZ XVector { get; private set; }
        public XYZ YVector { get; private set; }

        internal override GeometryObject Transformed(Transform t) { return new PlanarFace(loop.Select(t.OfPoint).ToList()); }
        internal override bool Contains(XYZ p)
        {
            // point on the plane and inside the polygon (even-odd rule in the face's own 2-D coordinates)
            if (System.Math.Abs((p - Origin).DotProduct(FaceNormal)) > 1e-6) return false;
            double u = (p - Origin).DotProduct(XVector), v = (p - Origin).DotProduct(YVector);
            bool inside = false;
            for (int i = 0, j = loop.Count - 1; i < loop.Count; j = i++)
            {
                double ui = (loop[i] - Origin).DotProduct(XVector), vi = (loop[i] - Origin).DotProduct(YVector);
                double uj = (loop[j] - Origin).DotProduct(XVector), vj = (loop[j] - Origin).DotProduct(YVector);
                if ((vi > v) != (vj > v) && u < (uj - ui) * (v - vi) / (vj - vi) + ui) inside = !inside;
            }
            return inside;
        }
        internal override XYZ PlanePoint(Curve c)
        {
            if (!(c is Line l)) return null;
            double den = FaceNormal.DotProduct(l.Direction);
            if (System.Math.Abs(den) < 1e-12) return null;
            double t = FaceNormal.DotProduct(Origin - l.Origin) / den;
            XYZ p = l.Origin + l.Direction * t;
            return l.IsBound && (t < -1e-9 || t > l.Length + 1e-9) ? null : p;
        }
        internal override IEnumerable<Curve> Boundary()
        {
            for (int i = 0; i < loop.Count; i++) yield return Line.CreateBound(loop[i], loop[(i + 1) % loop.Count]);
        }
        internal override double ComputeArea()
        {
            XYZ n = XYZ.Zero;
            for (int i = 1; i + 1 < loop.Count; i++) n = n + (loop[i] - loop[0]).CrossProduct(loop[i + 1] - loop[0]);
            return n.GetLength() / 2;
        }
    }
}
