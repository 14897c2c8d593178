// Stand-in for Revit's ContextualHelpType.
namespace Autodesk.Revit.UI
{
    public enum ContextualHelpType { None, Url, ContextId, ChmFile }
}
