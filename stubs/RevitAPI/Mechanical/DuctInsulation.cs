// Stand-in for Revit's duct/pipe insulation and flexible duct/pipe classes.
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
