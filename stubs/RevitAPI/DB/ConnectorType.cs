// Stand-in for Revit's ConnectorType: the kind of a connector (an end of a curve or fitting, or a tap on a curve).
namespace Autodesk.Revit.DB
{
    public enum ConnectorType { Invalid = 0, End = 1, Curve = 2, Physical = 3, Logical = 4 }
}
