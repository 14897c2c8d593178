// Stand-in for Revit's CurveArray.
using System.Collections;
using System.Collections.Generic;

namespace Autodesk.Revit.DB
{
    public class CurveArray : IEnumerable
    {
        private readonly List<Curve> items = new List<Curve>();
        public int Size { get { return items.Count; } }
        public bool IsEmpty { get { return items.Count == 0; } }
        public void Append(Curve c) { items.Add(c); }
        public Curve get_Item(int index) { return items[index]; }
        [System.Runtime.CompilerServices.IndexerName("Items")]
        public Curve this[int index] { get { return items[index]; } set { items[index] = value; } }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }
}
