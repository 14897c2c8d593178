// Stand-in for Revit's ChangeType: what kind of change triggers an updater.
namespace Autodesk.Revit.DB
{
    public class ChangeType
    {
        internal enum Kind { Any, Addition, Deletion, Parameter, Geometry }
        internal readonly Kind kind;
        internal readonly int parameterId;

        internal ChangeType(Kind kind, int parameterId = 0) { this.kind = kind; this.parameterId = parameterId; }
    }
}
