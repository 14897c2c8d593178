// Stand-in for Revit's InsulationLiningBase and the duct/pipe insulation and flexible duct/pipe, conduit classes.
namespace Autodesk.Revit.DB
{
    public class InsulationLiningBase : MEPCurve
    {
        protected InsulationLiningBase() { }
        public ElementId HostElementId { get { return new ElementId(hostId); } }
        public double Thickness { get { return get_Parameter(BuiltInParameter.RBS_CURVE_WIDTH_PARAM)?.AsDouble() ?? 0; } }
    }
}

namespace Autodesk.Revit.DB.Mechanical
{
    public class DuctInsulation : InsulationLiningBase { protected DuctInsulation() { } internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_DuctInsulations; } } }
    public class FlexDuct : MEPCurve { protected FlexDuct() { } }
}

namespace Autodesk.Revit.DB.Plumbing
{
    public class PipeInsulation : InsulationLiningBase { protected PipeInsulation() { } internal override int DefaultCategory { get { return (int)BuiltInCategory.OST_PipeInsulations; } } }
    public class FlexPipe : MEPCurve { protected FlexPipe() { } }
}

namespace Autodesk.Revit.DB.Electrical
{
    public class Conduit : MEPCurve { protected Conduit() { } }
}
