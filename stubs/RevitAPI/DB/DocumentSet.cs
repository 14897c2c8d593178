// Stand-in for Revit's DocumentSet.
using System.Collections;
using System.Collections.Generic;

namespace Autodesk.Revit.DB
{
    public class DocumentSet : IEnumerable
    {
        private readonly List<Document> items = new List<Document>();
        public int Size { get { return items.Count; } }
        public bool IsEmpty { get { return items.Count == 0; } }
        public bool Insert(Document d) { if (items.Contains(d)) return false; items.Add(d); return true; }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }
}
