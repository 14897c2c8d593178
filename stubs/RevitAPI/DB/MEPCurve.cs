// Stand-in for Revit's MEPCurve: a duct, pipe or cable tray run.
namespace Autodesk.Revit.DB
{
    public class MEPCurve : HostObject
    {
        protected MEPCurve() { }

        public ConnectorManager ConnectorManager { get { return ConnectorManager.For(this); } }
    }
}
