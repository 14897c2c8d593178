// Stand-in for Revit's ParameterSet.
using System.Collections;
using System.Collections.Generic;

namespace Autodesk.Revit.DB
{
    public class ParameterSet : IEnumerable
    {
        private readonly List<Parameter> items = new List<Parameter>();
        public int Size { get { return items.Count; } }
        public bool IsEmpty { get { return items.Count == 0; } }
        public bool Insert(Parameter p) { if (items.Contains(p)) return false; items.Add(p); return true; }
        public IEnumerator GetEnumerator() { return items.GetEnumerator(); }
    }
}
