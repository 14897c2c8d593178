// Stand-in for Revit's CategoryNameMap (the Categories' and a category's subcategories by name).
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Autodesk.Revit.DB
{
    public class CategoryNameMap : IEnumerable
    {
        internal readonly Dictionary<int, Category> byId = new Dictionary<int, Category>();

        public int Size { get { return byId.Count; } }
        public Category get_Item(string name) { return byId.Values.FirstOrDefault(c => c.Name == name); }
        public Category get_Item(BuiltInCategory category) { return Lookup((int)category); }

        /// <summary>The category of an id; built-in names are made on first use, others come from the model file.</summary>
        internal Category Lookup(int id)
        {
            Category c;
            if (byId.TryGetValue(id, out c)) return c;
            if (!System.Enum.IsDefined(typeof(BuiltInCategory), id) || id == -1) return null;
            string n = ((BuiltInCategory)id).ToString();
            if (n.StartsWith("OST_")) n = n.Substring(4);
            c = new Category(id, n);
            byId[id] = c;
            return c;
        }

        public IEnumerator GetEnumerator()
        {
            foreach (BuiltInCategory b in System.Enum.GetValues(typeof(BuiltInCategory))) Lookup((int)b);
            return byId.Values.ToList().GetEnumerator();
        }
    }
}
