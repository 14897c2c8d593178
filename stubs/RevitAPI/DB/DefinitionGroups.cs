// Stand-in for Revit's DefinitionGroups.
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class DefinitionGroups : IEnumerable<DefinitionGroup>
    {
        internal readonly List<DefinitionGroup> items = new List<DefinitionGroup>();

        internal DefinitionGroups() { }

        public int Size { get { return items.Count; } }
        public DefinitionGroup get_Item(string name) { return items.FirstOrDefault(g => g.Name == name); }
        public IEnumerator<DefinitionGroup> GetEnumerator() { return items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }
}
