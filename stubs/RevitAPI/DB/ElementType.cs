// Stand-in for Revit's ElementType: a type (symbol) of elements; Duplicate copies it under a new name.
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class ElementType : Element
    {
        protected ElementType() { }

        public virtual string FamilyName { get { return GetType().Name; } }

        /// <summary>A copy of this type under a new name (names are unique per class and family).</summary>
        public virtual ElementType Duplicate(string name)
        {
            if (doc.elements.Values.Any(e => e.GetType() == GetType() && e.Name == name && SameFamily(e)))
                throw new Autodesk.Revit.Exceptions.ArgumentException("The name \"" + name + "\" is already in use.", "name");
            var x = new XElement("Element");
            Save(x);
            var copy = (ElementType)System.Activator.CreateInstance(GetType(), true);
            copy.doc = doc;
            copy.Load(x);
            copy.uniqueId = null;
            copy.name = name;
            return doc.Add(copy);
        }

        internal virtual bool SameFamily(Element other) { return true; }

        /// <summary>A blank preview image of the size asked for (the stand-in draws no previews).</summary>
        public System.Drawing.Bitmap GetPreviewImage(System.Drawing.Size size) { return new System.Drawing.Bitmap(size.Width, size.Height); }
    }
}
