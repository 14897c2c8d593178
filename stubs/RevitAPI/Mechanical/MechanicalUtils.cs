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
            var free = terminal == null ? null : ConnectorManager.All(terminal).FirstOrDefault(c => c.ConnectorType == ConnectorType.End && !c.IsConnected);
            if (duct == null || free == null) return false;
            new ConnectorManager(duct).NewCurveConnector().ConnectTo(free);
            return true;
        }
    }
}
