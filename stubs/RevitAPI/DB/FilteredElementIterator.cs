// Stand-in for Revit's FilteredElementIterator: steps through the elements a collector passes.
using System.Collections;
using System.Collections.Generic;

namespace Autodesk.Revit.DB
{
    public class FilteredElementIterator : IEnumerator<Element>
    {
        private readonly List<Element> items;
        private int index = -1;
        internal FilteredElementIterator(List<Element> items) { this.items = items; }
        public Element Current { get { return items[index]; } }
        object IEnumerator.Current { get { return Current; } }
        public bool MoveNext() { return ++index < items.Count; }
        public void Reset() { index = -1; }
        public void Dispose() { }
    }
}
