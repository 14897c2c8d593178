// Stand-in for Revit's ElementTransformUtils: copies elements, moved by a vector; connections among the copied
// elements are copied with them, those to other elements are not.
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public static class ElementTransformUtils
    {
        public static ICollection<ElementId> CopyElements(Document document, ICollection<ElementId> elementsToCopy, XYZ translation)
        {
            document.RequireTransaction();
            var map = new Dictionary<int, int>();
            var copies = new List<Element>();
            foreach (var id in elementsToCopy)
            {
                var e = document.GetElement(id);
                var x = new XElement("Element");
                e.Save(x);
                var c = (Element)System.Activator.CreateInstance(e.GetType(), true);
                c.doc = document;
                c.Load(x);
                c.uniqueId = null;
                document.Add(c);
                map[e.id] = c.id;
                copies.Add(c);
            }
            foreach (var c in copies)
            {
                c.links.RemoveAll(l => !map.ContainsKey(l[1]));
                foreach (var l in c.links) l[1] = map[l[1]];
                if (c.location != null) c.location.Move(translation);
            }
            return copies.Select(c => c.Id).ToList();
        }
    }
}
