// Stand-in for Revit's IntersectionResultArray.
using System.Collections.Generic;

namespace Autodesk.Revit.DB
{
    public class IntersectionResultArray : System.Collections.IEnumerable
    {
        readonly List<IntersectionResult> items = new List<IntersectionResult>();
        public int Size { get { return items.Count; } }
        public bool IsEmpty { get { return items.Count == 0; } }
        public IntersectionResult get_Item(int index) { return items[index]; }
        public void Append(IntersectionResult r) { items.Add(r); }
        public System.Collections.IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }

    public enum SetComparisonResult { Disjoint = 2, Overlap = 8, Subset = 16, Superset = 32, Equal = 64 }
}
