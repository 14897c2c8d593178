// Stand-in for Revit's ParameterMap: an element's parameters by name.
using System.Collections.Generic;

namespace Autodesk.Revit.DB
{
    public class ParameterMap
    {
        private readonly Dictionary<string, Parameter> items = new Dictionary<string, Parameter>();
        public int Size { get { return items.Count; } }
        public bool IsEmpty { get { return items.Count == 0; } }
        public bool Contains(string key) { return items.ContainsKey(key); }
        public void Insert(string key, Parameter item) { items[key] = item; }
        public Parameter get_Item(string key) { return items[key]; }
        [System.Runtime.CompilerServices.IndexerName("ItemByName")]
        public Parameter this[string key] { get { return items[key]; } }
    }
}
