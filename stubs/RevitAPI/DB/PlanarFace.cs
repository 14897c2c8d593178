// Stand-in for Revit's PlanarFace (a flat face of a solid; this model holds no solids, so none is ever made).
namespace Autodesk.Revit.DB
{
    public abstract class PlanarFace : Face
    {
    }
}
