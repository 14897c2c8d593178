// Stand-in for Revit's Autodesk.Revit.DB.Electrical.Wire (a wire with its connectors, as an MEP curve of the model file).
namespace Autodesk.Revit.DB.Electrical
{
    public class Wire : MEPCurve
    {
        protected Wire() { }
    }
}
