// Stand-in for Revit's FindReferenceTarget.
namespace Autodesk.Revit.DB
{
    public enum FindReferenceTarget { Element, Mesh, Edge, Curve, Face, All }
}
