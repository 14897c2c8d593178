// Stand-in for Revit's Edge, EdgeArray and EdgeArrayArray: the boundary curves of a face.
using System.Collections.Generic;

namespace Autodesk.Revit.DB
{
    public class Edge : GeometryObject
    {
        readonly Curve curve;
        internal Edge(Curve c) { curve = c; }
        public Curve AsCurve() { return curve; }
        public IList<XYZ> Tessellate() { return curve.Tessellate(); }
        public double ApproximateLength { get { return curve.Length; } }
        internal override GeometryObject Transformed(Transform t) { return new Edge((Curve)curve.Transformed(t)); }
    }

    public class EdgeArray : IEnumerable<Edge>
    {
        readonly List<Edge> items = new List<Edge>();
        public int Size { get { return items.Count; } }
        public bool IsEmpty { get { return items.Count == 0; } }
        public Edge get_Item(int index) { return items[index]; }
        public void Append(Edge e) { items.Add(e); }
        public IEnumerator<Edge> GetEnumerator() { return items.GetEnumerator(); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return items.GetEnumerator(); }
    }

    public class EdgeArrayArray : IEnumerable<EdgeArray>
    {
        readonly List<EdgeArray> items = new List<EdgeArray>();
        public int Size { get { return items.Count; } }
        public EdgeArray get_Item(int index) { return items[index]; }
        public void Append(EdgeArray e) { items.Add(e); }
        public IEnumerator<EdgeArray> GetEnumerator() { return items.GetEnumerator(); }
        System.Collections.IEnumerator System.Collections.IEnumerable.GetEnumerator() { return items.GetEnumerator(); }
    }
}
