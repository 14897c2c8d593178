// Stand-in for Revit's CategorySet.
using System.Collections;
using System.Collections.Generic;

namespace Autodesk.Revit.DB
{
    public class CategorySet : IEnumerable
    {
        internal readonly List<Category> items = new List<Category>();
        public int Size { get { return items.Count; } }
        public bool IsEmpty { get { return items.Count == 0; } }
        public bool Insert(Category c) { if (Contains(c)) return false; items.Add(c); return true; }
        public bool Contains(Category c) { return c != null && items.Exists(x => x.Id == c.Id); }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }
}
