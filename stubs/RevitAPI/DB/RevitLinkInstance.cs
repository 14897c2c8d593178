// Stand-in for Revit's RevitLinkInstance and RevitLinkType: a linked model; this model holds no linked documents.
namespace Autodesk.Revit.DB
{
    public class RevitLinkInstance : Instance
    {
        protected RevitLinkInstance() { }
        public Document GetLinkDocument() { return null; }
    }

    public class RevitLinkType : ElementType
    {
        protected RevitLinkType() { }
        public ExternalFileReference GetExternalFileReference() { return new ExternalFileReference(new ModelPath(Name)); }
    }

    public class ModelPath
    {
        internal readonly string path;
        internal ModelPath(string p) { path = p; }
    }

    public class ExternalFileReference
    {
        private readonly ModelPath path;
        internal ExternalFileReference(ModelPath p) { path = p; }
        public ModelPath GetAbsolutePath() { return path; }
        public ModelPath GetPath() { return path; }
    }

    public static class ModelPathUtils
    {
        public static string ConvertModelPathToUserVisiblePath(ModelPath path) { return path.path; }
    }
}
