// Stand-in for Revit's Autodesk.Revit.DB.Mechanical.MechanicalUtils: connects an air terminal to a duct by a tap.
using System.Linq;

namespace Autodesk.Revit.DB.Mechanical
{
    public static class MechanicalUtils
    {
        public static bool ConnectAirTerminalOnDuct(Document document, ElementId airTerminalId, ElementId ductId)
        {
            var terminal = document.GetElement(airTerminalId);
            var duct = document.GetElement(ductId) as Duct;
            var free = terminal == null ? null : (terminal as FamilyInstance)?.MEPModel?.ConnectorManager.Connectors.Cast<Connector>().FirstOrDefault(c => c.ConnectorType == ConnectorType.End && !c.IsConnected);
            if (duct == null || free == null) return false;
            duct.ConnectorManager.NewCurveConnector().ConnectTo(free);
            return true;
        }
    }
}
