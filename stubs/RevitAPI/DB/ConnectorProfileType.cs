// Stand-in for Revit's ConnectorProfileType: the section shape of a connector.
namespace Autodesk.Revit.DB
{
    public enum ConnectorProfileType { Invalid = -1, Round = 0, Rectangular = 1, Oval = 2 }
}
