// Stand-in for Revit's RevitLinkInstance, RevitLinkType, ExternalFileReference, ModelPath and ModelPathUtils: a link type names a model file (model attribute path, relative to the host model); its instances place it by their transform and open it as a linked document.
using System.IO;
using System.Linq;
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class RevitLinkType : ElementType
    {
        internal string path;
        protected RevitLinkType() { }

        internal string FullPath { get { return Path.GetFullPath(Path.Combine(Path.GetDirectoryName(doc.PathName) ?? "", path ?? "")); } }
        internal ExternalFileReference FileReference() { return new ExternalFileReference(new ModelPath(FullPath)); }

        internal override void Save(XElement x) { base.Save(x); x.SetAttributeValue("path", path); }
        internal override void Load(XElement x) { base.Load(x); path = (string)x.Attribute("path"); }
    }

    public class RevitLinkInstance : Instance
    {
        protected RevitLinkInstance() { }

        /// <summary>The linked model, opened in the session the first time it is asked for.</summary>
        public Document GetLinkDocument()
        {
            var type = doc.Lookup(typeId) as RevitLinkType;
            if (type == null || !File.Exists(type.FullPath)) return null;
            var open = doc.Application.documents.FirstOrDefault(d => d.PathName == type.FullPath);
            if (open != null) return open;
            var linked = Document.Open(type.FullPath, doc.Application);
            doc.Application.documents.Add(linked);
            return linked;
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
