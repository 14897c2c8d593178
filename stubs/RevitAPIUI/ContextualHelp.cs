// Stand-in for Revit's ContextualHelp: a help reference (file or URL) kept as given.
namespace Autodesk.Revit.UI
{
    public enum ContextualHelpType { None, ContextId, Url, ChmFile }

    public class ContextualHelp
    {
        public ContextualHelp(ContextualHelpType helpType, string helpPath) { HelpType = helpType; HelpPath = helpPath; }
        public ContextualHelpType HelpType { get; set; }
        public string HelpPath { get; set; }
    }
}
