// Stand-in for Revit's BindingMap (Document.ParameterBindings): project parameters and their category bindings; inserting one gives the elements of its categories the parameter, removing one takes it away.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class BindingMap : DefinitionBindingMap
    {
        private readonly Document doc;

        internal BindingMap(Document doc) { this.doc = doc; }

        private int IndexOf(Definition d)
        {
            int i = entries.FindIndex(e => e.Key == d);
            return i >= 0 ? i : entries.FindIndex(e => e.Key.Name == d.Name);
        }

        private static Guid GuidOf(Definition d) { return d is ExternalDefinition x ? x.GUID : Guid.Empty; }

        public bool Insert(Definition key, Binding item)
        {
            if (Contains(key)) return false;
            doc.RequireTransaction();
            Bind(key, (ElementBinding)item);
            return true;
        }

        public bool ReInsert(Definition key, Binding item)
        {
            doc.RequireTransaction();
            if (Contains(key)) Unbind(entries[IndexOf(key)].Key);
            Bind(key, (ElementBinding)item);
            return true;
        }

        /// <summary>The palette group is not kept here.</summary>
        public bool Insert(Definition key, Binding item, BuiltInParameterGroup parameterGroup) { return Insert(key, item); }
        /// <summary>
        /// As with Insert, this stub drops the group, whereas Revit puts the rebound parameter in
        /// that group of the properties palette.
        /// </summary>
        public bool ReInsert(Definition key, Binding item, BuiltInParameterGroup parameterGroup) { return ReInsert(key, item); }

        public bool Remove(Definition key)
        {
            if (!Contains(key)) return false;
            doc.RequireTransaction();
            Unbind(entries[IndexOf(key)].Key);
            return true;
        }

        public override bool Contains(Definition key) { return IndexOf(key) >= 0; }
        public override Binding get_Item(Definition key) { int i = IndexOf(key); return i < 0 ? null : entries[i].Value; }

        private void Bind(Definition key, ElementBinding binding)
        {
            var def = doc.DefinitionFor(key.Name, GuidOf(key), key.ParameterType);
            entries.Add(new KeyValuePair<Definition, Binding>(def, binding));
            var storage = StorageFor(key.ParameterType);
            foreach (var e in doc.elements.Values.ToList())
                if (Applies(binding, e) && e.get_Parameter(def) == null)
                {
                    e.Touch();
                    e.parameters.Add(new Parameter(e, def, storage, null) { guid = GuidOf(key) });
                }
        }

        private void Unbind(Definition def)
        {
            entries.RemoveAll(e => e.Key == def);
            foreach (var e in doc.elements.Values.ToList())
                if (e.parameters.RemoveAll(p => p.definition == def) > 0) e.Touch();
        }

        private static bool Applies(ElementBinding b, Element e)
        {
            if ((b is TypeBinding) != (e is ElementType)) return false;
            return b.Categories.items.Any(c => c.Id.IntegerValue == e.categoryId);
        }

        internal static StorageType StorageFor(ParameterType t)
        {
            switch (t)
            {
                case ParameterType.Text: case ParameterType.URL: case ParameterType.MultilineText: return StorageType.String;
                case ParameterType.Integer: case ParameterType.YesNo: return StorageType.Integer;
                case ParameterType.Material: case ParameterType.FamilyType: case ParameterType.Image: return StorageType.ElementId;
                default: return StorageType.Double;
            }
        }

        // ---- the model file: <Binding name=".." kind="Instance|Type" guid=".." ptype="Text" categories="OST_Doors,OST_Walls"/> ----

        internal void Save(XElement x)
        {
            foreach (var e in entries)
            {
                var b = (ElementBinding)e.Value;
                var bx = new XElement("Binding", new XAttribute("name", e.Key.Name), new XAttribute("kind", b is TypeBinding ? "Type" : "Instance"),
                    new XAttribute("ptype", e.Key.ParameterType),
                    new XAttribute("categories", string.Join(",", b.Categories.items.Select(c => ModelXml.CategoryName(c.Id.IntegerValue)))));
                var p = doc.elements.Values.SelectMany(el => el.parameters).FirstOrDefault(q => q.definition == e.Key && q.IsShared);
                if (p != null) bx.SetAttributeValue("guid", p.guid);
                x.Add(bx);
            }
        }

        /// <summary>Bindings of a model file: elements keep the parameters the file gives them; those of the bound categories that lack one get it.</summary>
        internal void Load(XElement x)
        {
            entries.Clear();
            foreach (var bx in x.Elements("Binding"))
            {
                var guid = bx.Attribute("guid") == null ? Guid.Empty : Guid.Parse((string)bx.Attribute("guid"));
                var ptype = bx.Attribute("ptype") == null ? ParameterType.Text : (ParameterType)Enum.Parse(typeof(ParameterType), (string)bx.Attribute("ptype"), true);
                var def = doc.DefinitionFor((string)bx.Attribute("name"), guid, ptype);
                var cats = new CategorySet();
                foreach (var c in ((string)bx.Attribute("categories") ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries))
                {
                    int cid = ModelXml.CategoryId(c.Trim());
                    cats.Insert(doc.Settings.Categories.Lookup(cid) ?? (doc.Settings.Categories.byId[cid] = new Category(cid, c.Trim())));
                }
                ElementBinding b = (string)bx.Attribute("kind") == "Type" ? (ElementBinding)new TypeBinding(cats) : new InstanceBinding(cats);
                entries.Add(new KeyValuePair<Definition, Binding>(def, b));
                var storage = StorageFor(ptype);
                foreach (var e in doc.elements.Values)
                    if (Applies(b, e) && !e.parameters.Any(p => p.definition == def))
                        e.parameters.Add(new Parameter(e, def, storage, null) { guid = guid });
            }
        }
    }

    public abstract class DefinitionBindingMap : IEnumerable
    {
        internal readonly List<KeyValuePair<Definition, Binding>> entries = new List<KeyValuePair<Definition, Binding>>();

        public int Size { get { return entries.Count; } }
        public bool IsEmpty { get { return entries.Count == 0; } }
        public abstract bool Contains(Definition key);
        public abstract Binding get_Item(Definition key);
        public DefinitionBindingMapIterator ForwardIterator() { return new DefinitionBindingMapIterator(entries.ToList()); }
        public IEnumerator GetEnumerator() { return entries.Select(e => e.Value).ToList().GetEnumerator(); }
    }

    public class DefinitionBindingMapIterator : IEnumerator
    {
        private readonly List<KeyValuePair<Definition, Binding>> items;
        private int i = -1;
        internal DefinitionBindingMapIterator(List<KeyValuePair<Definition, Binding>> items) { this.items = items; }
        public Definition Key { get { return items[i].Key; } }
        public object Current { get { return items[i].Value; } }
        public bool MoveNext() { return ++i < items.Count; }
        public void Reset() { i = -1; }
    }
}
