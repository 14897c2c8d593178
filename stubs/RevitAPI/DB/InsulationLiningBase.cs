// Stand-in for Revit's InsulationLiningBase: insulation or lining of a host element (model attribute host), with its thickness as a parameter.
namespace Autodesk.Revit.DB
{
    public class InsulationLiningBase : MEPCurve
    {
        protected InsulationLiningBase() { }
        public ElementId HostElementId { get { return new ElementId(hostId); } }
        public double Thickness { get { return LookupParameter("Thickness")?.AsDouble() ?? 0; } }
    }
}
