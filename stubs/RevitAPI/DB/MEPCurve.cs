// Stand-in for Revit's MEPCurve: a duct, pipe or cable tray run along its location curve, with a connector at each end.
using System.Xml.Linq;

namespace Autodesk.Revit.DB
{
    public class MEPCurve : HostObject
    {
        internal ConnectorManager connectorManager;

        protected MEPCurve() { }

        public ConnectorManager ConnectorManager { get { return connectorManager ?? (connectorManager = new ConnectorManager(this, null, null)); } }
        public Level ReferenceLevel { get { return doc == null ? null : doc.Lookup(levelId) as Level; } }

        internal override void Save(XElement x)
        {
            base.Save(x);
            if (connectorManager != null) connectorManager.Save(x);
        }

        internal override void Load(XElement x)
        {
            base.Load(x);
            connectorManager = ConnectorManager.Load(this, x);
        }
    }
}
