// Stand-in for Revit's Definitions (of a shared parameter group).
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class Definitions : IEnumerable<Definition>
    {
        internal readonly List<Definition> items = new List<Definition>();

        internal DefinitionGroup group;

        internal Definitions() { }

        [System.Runtime.CompilerServices.IndexerName("ByName")]
        public Definition this[string name] { get { return get_Item(name); } }

        public Definition Create(ExternalDefinitionCreationOptions options)
        {
            var d = new ExternalDefinition(options.Name, options.GUID == Guid.Empty ? Guid.NewGuid() : options.GUID, options.Type, group, options.Description ?? "") { Visible = options.Visible };
            items.Add(d);
            group.file.Save();
            return d;
        }

        public int Size { get { return items.Count; } }
        public Definition get_Item(string name) { return items.FirstOrDefault(d => d.Name == name); }
        public IEnumerator<Definition> GetEnumerator() { return items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return GetEnumerator(); }
    }
}
