// Stand-in for Revit's ContextualHelp: the help (file, URL or id) that F1 opens on a ribbon item.
namespace Autodesk.Revit.UI
{
    public class ContextualHelp
    {
        public ContextualHelp(ContextualHelpType helpType, string helpPath) { HelpType = helpType; HelpPath = helpPath; }

        public ContextualHelpType HelpType { get; set; }
        public string HelpPath { get; set; }
    }
}
