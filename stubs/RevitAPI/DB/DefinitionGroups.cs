// Stand-in for Revit's DefinitionGroups.
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class DefinitionGroups : IEnumerable<DefinitionGroup>
    {
        internal readonly List<DefinitionGroup> items = new List<DefinitionGroup>();

        internal DefinitionFile file;

        internal DefinitionGroups() { }

        [System.Runtime.CompilerServices.IndexerName("ByName")]
        public DefinitionGroup this[string name] { get { return get_Item(name); } }

        public DefinitionGroup Create(string name)
        {
            if (get_Item(name) != null) throw new Autodesk.Revit.Exceptions.ArgumentException("A group named " + name + " exists already.");
            var g = new DefinitionGroup(name) { id = (items.Count + 1).ToString(), file = file };
            items.Add(g);
            file.Save();
            return g;
        }

        public int Size { get { return items.Count; } }
        public DefinitionGroup get_Item(string name) { return items.FirstOrDefault(g => g.Name == name); }
        public IEnumerator<DefinitionGroup> GetEnumerator() { return items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }
}
