// Stand-in for Revit's Definitions (of a shared parameter group).
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class Definitions : IEnumerable<Definition>
    {
        internal readonly List<Definition> items = new List<Definition>();

        internal Definitions() { }

        public int Size { get { return items.Count; } }
        public Definition get_Item(string name) { return items.FirstOrDefault(d => d.Name == name); }
        public IEnumerator<Definition> GetEnumerator() { return items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }
}
