// Stand-in for Revit's Solid: a convex prism held as its planar faces (the only solids this model makes: boxes of walls and extrusions), computed for real.
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class Solid : GeometryObject
    {
        internal readonly List<PlanarFace> faces = new List<PlanarFace>();

        internal Solid(IEnumerable<PlanarFace> faces) { this.faces.AddRange(faces); }

        /// <summary>The faces; the facets of an extruded arc show as the one curved face they approximate.</summary>
        public FaceArray Faces
        {
            get
            {
                var a = new FaceArray();
                foreach (var f in faces)
                    if (f.curved == null) a.Append(f);
                    else if (!a.Contains(f.curved)) a.Append(f.curved);
                return a;
            }
        }
        public double Volume { get { return 0 == faces.Count ? 0 : faces.Sum(f => f.Origin.DotProduct(f.FaceNormal) * f.Area) / 3; } }

        internal override GeometryObject Transformed(Transform t) { return new Solid(faces.Select(f => (PlanarFace)f.Transformed(t))); }

        /// <summary>The prism that the closed planar polygon makes when swept along direction by distance.</summary>
        internal static Solid Extrude(IList<XYZ> polygon, XYZ direction, double distance)
        {
            XYZ d = direction.Normalize() * distance;
            var top = polygon.Select(p => p + d).ToList();
            var list = new List<PlanarFace> { new PlanarFace(polygon.Reverse().ToList()), new PlanarFace(top) };
            for (int i = 0; i < polygon.Count; i++)
            {
                var a = polygon[i]; var b = polygon[(i + 1) % polygon.Count];
                list.Add(new PlanarFace(new List<XYZ> { a, b, b + d, a + d }));
            }
            var centre = polygon.Aggregate(XYZ.Zero, (s, p) => s + p) / polygon.Count + d / 2;
            foreach (var f in list) if (f.FaceNormal.DotProduct(f.Origin - centre) < 0) f.Reverse();
            return new Solid(list);
        }
    }

    public class FaceArray : List<Face>
    {
        public int Size { get { return Count; } }
        public bool IsEmpty { get { return Count == 0; } }
        public void Append(Face face) { Add(face); }
    }
}
