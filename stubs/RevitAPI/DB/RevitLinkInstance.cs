// Stand-in for Revit's RevitLinkInstance, RevitLinkType, ExternalFileReference, ModelPath and ModelPathUtils: a link names a model file (model attribute path on the instance or on its link type, relative to the host model); the instance places it by its transform and opens it once as a linked document.
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class RevitLinkType : ElementType
    {
        internal string path;
        protected RevitLinkType() { }

        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_RvtLinks; } }

        internal string FullPath { get { return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(doc.PathName) ?? "", path ?? "")); } }
        internal ExternalFileReference FileReference() { return new ExternalFileReference(new ModelPath(FullPath)); }

        internal override void Save(XElement x) { base.Save(x); x.SetAttributeValue("path", path); }
        internal override void Load(XElement x) { base.Load(x); path = (string)x.Attribute("path"); }
    }

    public class RevitLinkInstance : Instance
    {
        internal string path;

        protected RevitLinkInstance() { }

        internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_RvtLinks; } }

        /// <summary>The linked model, opened in the session the first time it is asked for.</summary>
        public Document GetLinkDocument()
        {
            string file = path != null ? Path.GetFullPath(Path.Combine(Path.GetDirectoryName(doc.PathName) ?? "", path))
                : doc.Lookup(typeId) is RevitLinkType type ? type.FullPath : null;
            if (file == null || !File.Exists(file)) return null;
            var open = doc.Application.documents.FirstOrDefault(d => d.PathName == file);
            if (open != null) return open;
            var linked = Document.Open(file, doc.Application);
            linked.IsLinked = true;
            doc.Application.documents.Add(linked);
            return linked;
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

    public class ExternalFileReference
    {
        private readonly ModelPath path;
        internal ExternalFileReference(ModelPath path) { this.path = path; }
        public ModelPath GetAbsolutePath() { return path; }
        public ModelPath GetPath() { return path; }
    }

    public class ModelPath
    {
        internal readonly string path;
        internal ModelPath(string path) { this.path = path; }
    }

    public static class ModelPathUtils
    {
        public static string ConvertModelPathToUserVisiblePath(ModelPath path) { return path.path; }
    }
}
