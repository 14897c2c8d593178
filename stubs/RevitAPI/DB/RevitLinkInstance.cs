// Stand-in for Revit's RevitLinkInstance: a linked model placed by its location; the linked model is the model file named by the "path" attribute (relative to the host model), opened once when first asked for.
using System.IO;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class RevitLinkInstance : Instance
    {
        internal string path;
        private Document link;

        protected RevitLinkInstance() { }

        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_RvtLinks; } }

        public Document GetLinkDocument()
        {
            if (link == null && !string.IsNullOrEmpty(path))
            {
                string dir = string.IsNullOrEmpty(doc.PathName) ? "" : Path.GetDirectoryName(doc.PathName);
                string file = Path.Combine(dir, path);
                if (File.Exists(file))
                {
                    link = Document.Open(file, doc.Application);
                    link.IsLinked = true;
                    doc.Application.documents.Add(link);
                }
            }
            return link;
        }

        internal override void Save(XElement x)
        {
            base.Save(x);
            if (path != null) x.SetAttributeValue("path", path);
        }

        internal override void Load(XElement x)
        {
            base.Load(x);
            path = (string)x.Attribute("path");
        }
    }
}
